/*
 * Customization entry that starts with an empty sorted map, the given customization ID and the
 * default resource category; nothing here fills or reads the map.
 */
using System;
using System.Collections.Generic;

using Valraria.Data;

using IxneDor.Properties;


namespace IxneDor
{
    public class EntityCategory : CustomEntry
    {
        private SortedDictionary<String, object> m_arrayEntityEntries;

        public EntityCategory( int CustomizationID )
            : base()
        {
            m_arrayEntityEntries = new SortedDictionary<String, object>();
            m_iCustomizationID = CustomizationID;
            m_eResourceCategory = default(CustomizationResType);
        }
    }
}
