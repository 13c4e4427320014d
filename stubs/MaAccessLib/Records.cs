// Stand-in for the CRM's data-access library (MaAccessLib): the record objects MaHost.CreateObject
// makes, each over one address book table, with the columns 002's COM_Da reads and writes.
namespace MaAccessLib
{
    /// <summary>A row of Custom_Child: custom data attached to an address book entry.</summary>
    public class CustomChild : MaRecord
    {
        CustomChild() : base("Custom_Child", "App_Id", "Custom_Id", "Custom_Number") { }

        public string App_Id { get { return GetText(); } set { Set(value); } }
        public string Custom_Id { get { return GetText(); } set { Set(value); } }
        public short Custom_Number { get { return Get<short>(); } set { Set(value); } }
        public short Entity_Type { get { return Get<short>(); } set { Set(value); } }
        public string Client_Id { get { return GetText(); } set { Set(value); } }
        public short Client_Number { get { return Get<short>(); } set { Set(value); } }
        public string Text1 { get { return GetText(); } set { Set(value); } }
        public string Date1 { get { return GetDate(); } set { Set(value); } }
        public string Date2 { get { return GetDate(); } set { Set(value); } }
        public string Date3 { get { return GetDate(); } set { Set(value); } }
    }

    /// <summary>A row of Custom_Independent: custom data of an application, not tied to an entry.</summary>
    public class CustomIndependent : MaRecord
    {
        CustomIndependent() : base("Custom_Independent", "App_Id", "Custom_Id", "Custom_Number") { }

        public string App_Id { get { return GetText(); } set { Set(value); } }
        public string Custom_Id { get { return GetText(); } set { Set(value); } }
        public short Custom_Number { get { return Get<short>(); } set { Set(value); } }
        public string Name { get { return GetText(); } set { Set(value); } }
        public string Text1 { get { return GetText(); } set { Set(value); } }
        public string Text2 { get { return GetText(); } set { Set(value); } }
        public string Text4 { get { return GetText(); } set { Set(value); } }
        public int Number1 { get { return Get<int>(); } set { Set(value); } }
        public int Number2 { get { return Get<int>(); } set { Set(value); } }
        public decimal Currency1 { get { return Get<decimal>(); } set { Set(value); } }
        public decimal Currency2 { get { return Get<decimal>(); } set { Set(value); } }
        public decimal Currency3 { get { return Get<decimal>(); } set { Set(value); } }
        public decimal Currency4 { get { return Get<decimal>(); } set { Set(value); } }
    }

    /// <summary>A row of Detail: the value of user-defined field Type_Id for Client_Id + Contact_Number.</summary>
    public class Detail : MaRecord
    {
        Detail() : base("Detail", "Type_Id", "Client_Id", "Contact_Number") { }

        public int Type_Id { get { return Get<int>(); } set { Set(value); } }
        public string Client_Id { get { return GetText(); } set { Set(value); } }
        public short Contact_Number { get { return Get<short>(); } set { Set(value); } }
        public string AlphaNumericCol { get { return GetText(); } set { Set(value); } }
    }

    /// <summary>A row of DetailDefs: the definition of a user-defined field.</summary>
    public class DetailDefs : MaRecord
    {
        DetailDefs() : base("DetailDefs", "Type_Id") { }

        public int Type_Id { get { return Get<int>(); } set { Set(value); } }
        public int Client_Type { get { return Get<int>(); } set { Set(value); } }
        public int Code_Id { get { return Get<int>(); } set { Set(value); } }
        public string Description { get { return GetText(); } set { Set(value); } }

        public bool EndSearch()
        {
            return EndSelect();
        }
    }
}
