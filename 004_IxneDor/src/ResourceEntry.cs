namespace IxneDor
{
    /// <summary>
    /// One resource string of a client module (menu, dialog, label, ...), with its default and custom text.
    /// Its strings start as "" like CustomEntry().
    /// </summary>
    public class ResourceEntry : CustomEntry
    {
        public ResourceEntry(int iCustomizationID)
            : base()
        {
            m_iCustomizationID = iCustomizationID;
        }
    }
}
