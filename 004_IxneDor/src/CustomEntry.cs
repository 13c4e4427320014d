/*
 * Models one customization record: a resource's category, ID, default and custom values, comment
 * and edit details, filled from the attributes of an XmlTextReader's current node. Three loaders
 * read three XML shapes: a default resource entry (ID, type, module, text), a string element's
 * default and custom values with comment, and a full customization string element. Each loader
 * steps through the current node's attributes by index and compares each name with known tags.
 * Unknown attributes are skipped, and a repeated attribute overwrites the earlier value. Category
 * text is turned into the enum by Customization.TranslateResourceTypeStr.
 */
using System.Xml;
using Valraria.Data;

namespace IxneDor
{
	/// <summary>
	/// This class is for modeling the Customized record.  A relationship must be built w/ the existing record
	/// and then display on the grid
	/// </summary>
	public class CustomEntry
	{
		public int m_iCustomizationID;
		public string m_sCustomizationType;
		public CustomizationResType m_eResourceCategory;
		public string m_sResourceCategory;
		public string m_sResourceID;
		public string m_sResourceDefaultValue;
		public string m_sResourceCustomValue;
		public string m_sLastAppliedCustomValue; //For Export.
		public string m_sResourceComment;
		public string m_sModifyBy;
		public string m_sLastModifyDate;
		public string m_sModuleName;
		public eStatus m_eStatus;
		public bool m_bExactMatchSearching;
		public bool m_bExactMatchReplacement;
		
	
		public enum eStatus
		{
			Default = 0,
			Existing,
			Imported,
			Modified
		}


		public CustomEntry()
		{
			m_sResourceID			= "";
			m_sResourceDefaultValue	= "";
			m_sResourceCustomValue	= "";
			m_sLastAppliedCustomValue	= "";
			m_sResourceComment		= "";
			m_sModifyBy				= "";
			m_sLastModifyDate		= "";
			m_eStatus				= eStatus.Default;

			// Default flags for a new entry: searching is not exact-match, replacement is
			// exact-match.
			m_bExactMatchSearching = false;
			m_bExactMatchReplacement = true;
		}

		/// <summary>
		/// Sets only the ID, so the other fields keep the language defaults: null strings, false
		/// flags and eStatus.Default.
		/// </summary>
		public CustomEntry( int iID )
		{
			m_iCustomizationID = iID;
		}

		public bool LoadFatClientDefaultResourceEntryFromXML(XmlTextReader xReader)
		{
			// With no attributes the method returns false and changes no field.
			if(xReader.AttributeCount <= 0 )
				return false;

			for(int i=0; i<xReader.AttributeCount; i++)
			{
				// After the loop the reader stays on the last attribute rather than on the
				// element.
				xReader.MoveToAttribute(i);
				if( xReader.Name == Properties.Resources.XML_FAT_ID ) //ID
					m_sResourceID = xReader.Value;
				else if( xReader.Name == Properties.Resources.XML_FAT_Type ) //TYPE
				{
					// The raw type text is kept next to its translated enum value.
					m_sResourceCategory =  xReader.Value; //Tricky part
					m_eResourceCategory = Customization.TranslateResourceTypeStr( m_sResourceCategory );
				}
				else if( xReader.Name == Properties.Resources.XML_FAT_Module ) //Module
					m_sModuleName = xReader.Value;
				else if( xReader.Name == Properties.Resources.XML_FAT_Text ) //TEXT
					m_sResourceDefaultValue = xReader.Value;
			}
			return true;
		}

		/// <summary>
		/// Load default entity entries from Dms.Package.Default.xml.
		/// </summary>
		/// <param name="xReader">Xml text reader</param>
		/// <returns>Returns TRUE if successfully loading entity entry string from default package xml.</returns>
		public bool LoadEntityEntryStringFromXML(XmlTextReader xReader)
		{
			// Any other node is refused before any field changes; a matching element with no
			// attributes still returns true.
			if( (xReader.NodeType != XmlNodeType.Element) || (xReader.Name != Customization.XmlTag_String) )
				return false;

			if( xReader.HasAttributes )
			{
				for(int i=0; i<xReader.AttributeCount; i++)
				{
					xReader.MoveToAttribute(i);
					if (xReader.Name == Customization.XmlTag_Default_Value)	//default_value
						m_sResourceDefaultValue = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Custom_Value)	//custom_value
					{
						m_sResourceCustomValue = xReader.Value;
						// Keeps a copy of the loaded custom value, so the value loaded from the
						// file is still available after m_sResourceCustomValue is edited.
						m_sLastAppliedCustomValue = m_sResourceCustomValue;
					}
					else if (xReader.Name == Customization.XmlTag_Comment)	//comment
						m_sResourceComment = xReader.Value;
				}
			}
			return true;
		}

		public bool LoadCustomizationStringFromXML(XmlTextReader xReader)
		{
			// Uses the same element test as LoadEntityEntryStringFromXML, but does not set
			// m_sLastAppliedCustomValue.
			if( (xReader.NodeType != XmlNodeType.Element) || (xReader.Name != Customization.XmlTag_String) )
				return false;

			if( xReader.HasAttributes )
			{
				for(int i=0; i<xReader.AttributeCount; i++)
				{
					xReader.MoveToAttribute(i);
					// For example, a resource_category attribute fills both m_sResourceCategory
					// and m_eResourceCategory, while resource_id sets only m_sResourceID.
					if (xReader.Name == Customization.XmlTag_Resource_Category)	//resource_category
					{
						m_sResourceCategory = xReader.Value;	//Stored resource type
						m_eResourceCategory = Customization.TranslateResourceTypeStr(m_sResourceCategory);
					}
					else if (xReader.Name == Customization.XmlTag_Resource_ID)	//resource_id
						m_sResourceID = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Default_Value)	//default_value
						m_sResourceDefaultValue = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Custom_Value)	//custom_value
						m_sResourceCustomValue = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Comment)	//comment
						m_sResourceComment = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Modify_By)	//modify_by
						m_sModifyBy = xReader.Value;
					else if (xReader.Name == Customization.XmlTag_Last_Modify_Date)	//last_modify_date
						m_sLastModifyDate = xReader.Value;
				}
			}
			return true;
		}
	}
}
