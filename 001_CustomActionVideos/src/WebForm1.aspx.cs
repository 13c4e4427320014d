using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Valraria.Data;
using System.Data;

namespace CustomActionVideos
{
	/// <summary>
	/// Summary description for WebForm1.
	/// </summary>
	public class WebForm1 : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.DataGrid gridVideos;

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!IsPostBack)
			{
				DataTable table = null;

				AddressBookMaster ab = null;
				AbEntryAccess abAccess = null;
				AbEntryList abList = null;

				CustomAccess customAccess = null;
				CustomChildList childCustomList = null;
				CustomIndependentList independentCustomList = null;

				string custFilter = null;
				string loginString = null;

				loginString = Session["loginstring"] as string;
				ab = (AddressBookMaster)Session["maxAb"];
				abAccess = ab.CreateAbEntryAccess(loginString);
				string currentAddrBkEntryKey = Request.Form["CurrentKey"];
				Session["CurrentAddrBkEntryKey"] = currentAddrBkEntryKey;
                
				// Read the address book entry list
				abList = abAccess.ReadContactList(currentAddrBkEntryKey);
				AbEntry abEntry = abList.Item(0);

				// Read all videos from the custom independent entity which are connected to the current address book entry
				custFilter = "EQ(ParentKey," + (abEntry == null ? "" : abEntry.Key) + ")";
				customAccess = ab.CreateCustomAccess(loginString);
				childCustomList = customAccess.ReadChildList(custFilter);

				table = new DataTable();
				table.Columns.AddRange(new DataColumn[] { new DataColumn("Title"), new DataColumn("Director"), new DataColumn("Year"), new DataColumn("Rating"), new DataColumn("Category"), new DataColumn("Status"), new DataColumn("Rental"), new DataColumn("Due"), new DataColumn("Return") });

				// Read all videos from the independentdb which are connected to the current address book entry
				foreach (CustomChild customEntry in childCustomList)
				{
					custFilter = "EQ(CustomId," + customEntry.Text1 + ")";
					independentCustomList = customAccess.ReadIndependentList(custFilter);
			
					Valraria.Data.CustomIndependent videoEntry = null;
					videoEntry = independentCustomList.Item(0);
					
					if(videoEntry != null)
					{
						string[] strArr = new string[9];
						strArr[0] = videoEntry.Name.ToString();
						strArr[1] = videoEntry.Text1.ToString();
						strArr[2] = videoEntry.Number1.ToString();
						strArr[3] = videoEntry.Text2.ToString();
						strArr[4] = videoEntry.Text4.ToString();
						if (videoEntry.Number2.ToString() == "1")
							strArr[5] = "In";
						else
							strArr[5] = "Out";
						strArr[6] = customEntry.Date1.ToFriendlyString();
						strArr[7] = customEntry.Date2.ToFriendlyString();
						strArr[8] = customEntry.Date3.ToFriendlyString();

						table.NewRow();
						table.Rows.Add(strArr);
					}
				}

				gridVideos.DataSource = table;
				gridVideos.DataBind();   
			}
		}

		/// <summary>
		/// Change the opened page of the data grid.
		/// </summary>
		/// <param name="sender">Control who fired the event.</param>
		/// <param name="e">The event arguments.</param>
		public void OnNewPage (Object sender, DataGridPageChangedEventArgs  e)
		{
			gridVideos.CurrentPageIndex = e.NewPageIndex;

			DataTable table = null;

			AddressBookMaster ab = null;
			AbEntryAccess abAccess = null;
			AbEntryList abList = null;

			CustomAccess customAccess = null;
			CustomChildList childCustomList = null;
			CustomIndependentList independentCustomList = null;

			string custFilter = null;
			string loginString = null;

			loginString = Session["loginstring"] as string;
			ab = (AddressBookMaster)Session["maxAb"];
			abAccess = ab.CreateAbEntryAccess(loginString);

			string currentAddrBkEntryKey = Session["CurrentAddrBkEntryKey"] as string;
            
			// Read the address book entry list
			abList = abAccess.ReadContactList(currentAddrBkEntryKey);
			AbEntry abEntry = abList.Item(0);

			// Read all videos from the custom independent entity which are connected to the current address book entry
			customAccess = ab.CreateCustomAccess(loginString);
			custFilter = "EQ(ParentKey," + (abEntry == null ? "" : abEntry.Key) + ")";
			childCustomList = customAccess.ReadChildList(custFilter);

			table = new DataTable();
			table.Columns.AddRange(new DataColumn[] { new DataColumn("Title"), new DataColumn("Director"), new DataColumn("Year"), new DataColumn("Rating"), new DataColumn("Category"), new DataColumn("Status"), new DataColumn("Rental"), new DataColumn("Due"), new DataColumn("Return") });

			// Read all videos from the independentdb which are connected to the current address book entry
			foreach (CustomChild customEntry in childCustomList)
			{
				custFilter = "EQ(CustomId," + customEntry.Text1 + ")";
				independentCustomList = customAccess.ReadIndependentList(custFilter);
			
				Valraria.Data.CustomIndependent videoEntry = null;
				videoEntry = independentCustomList.Item(0);
					
				if(videoEntry != null)
				{
					string[] strArr = new string[9];
					strArr[0] = videoEntry.Name.ToString();
					strArr[1] = videoEntry.Text1.ToString();
					strArr[2] = videoEntry.Number1.ToString();
					strArr[3] = videoEntry.Text2.ToString();
					strArr[4] = videoEntry.Text4.ToString();
					if (videoEntry.Number2.ToString() == "1")
						strArr[5] = "In";
					else
						strArr[5] = "Out";
					strArr[6] = customEntry.Date1.ToFriendlyString();
					strArr[7] = customEntry.Date2.ToFriendlyString();
					strArr[8] = customEntry.Date3.ToFriendlyString();

					table.NewRow();
					table.Rows.Add(strArr);
				}
			}

			gridVideos.DataSource = table;
			gridVideos.DataBind();   
		}

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
