// Stand-in for the CRM's .NET data library (Valraria.Data): an address book's interface customization
// (its id, the tag names of the customization XML and the resource categories), used by 004_IxneDor.
using System;
using System.Collections.Generic;

namespace Valraria.Data
{
    /// <summary>Category of a resource string; TempImport marks strings imported from Excel.</summary>
    public enum CustomizationResType
    {
        Unknown = 0,
        Menu,
        Dialog,
        Label,
        Message,
        Toolbar,
        TempImport
    }

    public class Customization
    {
        // Tag and attribute names of the customization XML:
        // <customization version="2.0"><entities><entity class="Sales"><string default_value=".." custom_value=".." comment=".."/>
        // </entity><entity class="strings" type="module"><string resource_category=".." resource_id=".." .../></entity></entities></customization>
        public const string XmlTag_Customization = "customization";
        public const string XmlTag_Customization_Entities = "entities";
        public const string XmlTag_Customization_Entity = "entity";
        public const string XmlTag_Customization_Strings = "strings";
        public const string XmlTag_Class = "class";
        public const string XmlTag_Type = "type";
        public const string XmlTag_String = "string";
        public const string XmlTag_Resource_Category = "resource_category";
        public const string XmlTag_Resource_ID = "resource_id";
        public const string XmlTag_Default_Value = "default_value";
        public const string XmlTag_Custom_Value = "custom_value";
        public const string XmlTag_Comment = "comment";
        public const string XmlTag_Modify_By = "modify_by";
        public const string XmlTag_Last_Modify_Date = "last_modify_date";

        public int CustomizationId { get; internal set; }
        public string ModifyBy { get; internal set; }
        public DateTime LastModifyDate { get; internal set; }

        /// <summary>The stored name of a resource category.</summary>
        public static string TranslateResourceType(CustomizationResType type)
        {
            return type.ToString();
        }

        /// <summary>The category a stored name stands for (any letter case); Unknown for any other name.</summary>
        public static CustomizationResType TranslateResourceTypeStr(string type)
        {
            CustomizationResType result;
            if (Enum.TryParse(type, true, out result) && Enum.IsDefined(typeof(CustomizationResType), result))
                return result;
            return CustomizationResType.Unknown;
        }
    }

    public class CustomizationList
    {
        private readonly List<Customization> m_items = new List<Customization>();

        internal void Add(Customization customization)
        {
            m_items.Add(customization);
        }

        public int Count
        {
            get { return m_items.Count; }
        }

        public Customization this[int index]
        {
            get { return m_items[index]; }
        }
    }
}
