Option Explicit On

''' <summary>
''' Members of a Module are shared and reachable by their bare names anywhere in the project, so
''' every enum and constant here is project-wide and needs no ModDef prefix.
''' </summary>
Module ModDef
''' <summary>
''' Values are implicit, so CHECK_OUT is 0 and CHECK_IN is 1. Reordering the members changes those
''' numbers, and UpdateMenu compares statuses against them.
''' </summary>
Public Enum VideoStatus
    ''' <summary>
    ''' A VideoStatus variable that is never assigned holds 0, which reads as CHECK_OUT rather than
    ''' CHECK_IN.
    ''' </summary>
    CHECK_OUT
    CHECK_IN
End Enum

''' <summary>
''' DIS_FULL lists the whole catalogue. DIS_FOLLOWING lists only the current customer's rental
''' history (see IWinData.ResetRow).
''' </summary>
Public Enum DisplayMode
    ''' <summary>
    ''' Being first, DIS_FULL takes the value 0, so a DisplayMode variable that is never assigned
    ''' starts out listing the whole catalogue.
    ''' </summary>
    DIS_FULL
    DIS_FOLLOWING
End Enum

''' <summary>
''' USERID and PASSWORD are compile-time constants, so changing either one means rebuilding the
''' project.
''' </summary>
Public Const USERID As String = "MASTER"
Public Const PASSWORD As String = "YOUR_PASSWORD"
Public Const WIN_TITLE As String = "Videos (Net)"

'TEXT
Public Const STR_DUE_TIME_MSG As String = "All video rentals are due at midnight."
''' <summary>
''' This word is a separate literal from the one inside STR_DUE_TIME_MSG, so changing the due time
''' means editing both strings to keep them in agreement.
''' </summary>
Public Const STR_DUE_TIME As String = "midnight"
Public Const STR_DEFAULT_CATEGORY As String = "New Release"
Public Const STR_CHECKED_IN As String = "Checked In"
''' <summary>
''' The trailing space separates the label from whatever is joined after it, so STR_PRE_DUE &amp;
''' STR_FRIDAY gives "DUE: Friday".
''' </summary>
Public Const STR_PRE_DUE As String = "DUE: "
Public Const STR_DELETE_CONFIRM As String = "Are you sure you want to permanently delete this video from the database?"
''' <summary>
''' The seven day names run from Sunday to Saturday, the same order as the .NET DayOfWeek
''' enumeration, where Sunday is 0 and Saturday is 6.
''' </summary>
Public Const STR_SUNDAY As String = "Sunday"
Public Const STR_MONDAY As String = "Monday"
Public Const STR_TUESDAY As String = "Tuesday"
Public Const STR_WEDNESDAY As String = "Wednesday"
Public Const STR_THURSDAY As String = "Thursday"
Public Const STR_FRIDAY As String = "Friday"
Public Const STR_SATURDAY As String = "Saturday"

'MENU TEXT
Public Const MENU_STR_CHECK_IN_OUT As String = "&Check In / Out"
Public Const MENU_SBSTR_CHECK_IN_OUT As String = "Check the video in or out."
''' <summary>
''' Each MENU_STR_ caption pairs with the MENU_SBSTR_ text of the same suffix. An ampersand marks
''' the following letter as the menu access key, so this caption underlines S.
''' </summary>
Public Const MENU_STR_SHOW_ALL As String = "&Show All"
Public Const MENU_SBSTR_SHOW_ALL As String = "Show all videos or only those assigned to the current customer."
Public Const MENU_STR_ADD_VIDEO As String = "&Add"
Public Const MENU_SBSTR_ADD_VIDEO As String = "Add a new video to the database."
Public Const MENU_STR_EDIT_VIDEO As String = "&Edit"
Public Const MENU_SBSTR_EDIT_VIDEO As String = "Edit the selected video listing."
Public Const MENU_STR_DELETE_VIDEO As String = "&Delete"
Public Const MENU_SBSTR_DELETE_VIDEO As String = "Delete the selected video from the database."
''' <summary>
''' The ampersand falls inside the word, so the access key for Setup is u, which leaves S to Show
''' All.
''' </summary>
Public Const MENU_STR_SETUP As String = "Set&up"
Public Const MENU_SBSTR_SETUP_DATA As String = "Setup user-defined-fields and data for 3rd party tables."
''' <summary>
''' Initialize, Uninitialize, Create UDF and the Data Access captions below carry no ampersand, so
''' none of them has an access key.
''' </summary>
Public Const MENU_STR_INSTALL_DATA As String = "Initialize"
Public Const MENU_SBSTR_INSTALL_DATA As String = "Install initial data to 3rd party tables."
Public Const MENU_STR_UNINSTALL_DATA As String = "Uninitialize"
Public Const MENU_SBSTR_UNINSTALL_DATA As String = "Uninstall initial data from 3rd party tables."
Public Const MENU_STR_INSTALL_UDF As String = "Create UDF"
Public Const MENU_SBSTR_INSTALL_UDF As String = "Create User-Defined-Field."

Public Const MENU_STR_DATAACCESS As String = "Data Access"
Public Const MENU_SBSTR_DATAACCESS As String = "Select different data access method."
''' <summary>
''' The captions from here name the three data-access methods: an ODBC driver, a COM object and a
''' .NET object.
''' </summary>
Public Const MENU_STR_DATAACCESS_ODBC As String = "Valraria ODBC Driver"
Public Const MENU_SBSTR_DATAACCESS_ODBC As String = "Access data by Valraria ODBC driver."
Public Const MENU_STR_DATAACCESS_COM As String = "Valraria MaAccess"
Public Const MENU_SBSTR_DATAACCESS_COM As String = "Access data by Valraria MaAccess COM object."
Public Const MENU_STR_DATAACCESS_NET As String = "Maximize.Data"
Public Const MENU_SBSTR_DATAACCESS_NET As String = "Access data by Valraria.Data .NET object."

''' <summary>
''' Each menu entry string in IMenu carries one of these IDs, so every value must stay distinct.
''' </summary>
Public Const MENU_CHECK_IN_OUT = 11
''' <summary>
''' With no As clause, each ID takes its type from its literal, which is Integer here. The IDs run
''' unbroken from 11 to 23, so 24 is the next free value.
''' </summary>
Public Const MENU_SHOW_ALL = 12
Public Const MENU_ADD_VIDEO = 13
Public Const MENU_EDIT_VIDEO = 14
Public Const MENU_DELETE_VIDEO = 15
Public Const MENU_SETUP = 16
Public Const MENU_INSTALL_DATA = 17
Public Const MENU_UNINSTALL_DATA = 18
Public Const MENU_INSTALL_UDF = 19
''' <summary>
''' 20 is the ID for the Data Access caption. 21, 22 and 23 belong to the ODBC, COM and .NET
''' methods, in the same order as their captions.
''' </summary>
Public Const MENU_DATA = 20
Public Const MENU_DATA_ODBC = 21
Public Const MENU_DATA_COM = 22
Public Const MENU_DATA_NET = 23

Public Const TITLE_FRM_ADD As String = "Add New Video Listing"
Public Const TITLE_FRM_EDIT As String = "Edit Video Listing"
Public Const TITLE_DLG_DELETE As String = "Delete Video Listing"
Public Const TITLE_FRM_CHECK_OUT As String = "Video Check Out"
Public Const TITLE_DLG_CHECK_OUT As String = "Check Out Confirmation"
Public Const TITLE_DLG_CHECK_IN As String = "Video Check In"
Public Const TITLE_DLG_OVERDUE As String = "Video Overdue"
Public Const TITLE_DLG_ADD_ERROR As String = "Add New Video Listing Error"
Public Const TITLE_DLG_ERROR_NO_REC As String = "Check Out Error"

Public Const ERROR_DB_NOT_FOUND As String = "The video database (<Valraria>\MaData6\Plug-ins\BPWindow\Db\vdb.mdb) cannot be found."
Public Const ERROR_NEED_UNIQUE_ID As String = "Duplicate or missing Tag ID."
Public Const ERROR_NEED_TITLE As String = "Title is a mandatory field."
Public Const ERROR_NO_NOTE_RIGHTS As String = "A problem was encountered when logging this transaction. Make sure you have Note Insert rights."
Public Const ERROR_BAD_NUMBER_OF_DAYS As String = "Error - This number of days is not supported."
Public Const ERROR_VARIOUS_AUTOMATION As String = "An automation error has occurred. This BP Window may have become unstable. Restart Valraria."
Public Const ERROR_NO_DEFAULT_CATEGORY As String = "The default price category is missing from the database."
Public Const ERROR_NO_CURRENT_RECORD As String = "No customer is selected to rent this video.  Select a customer and try again."
Public Const ERROR_CATEGORY_NOT_DEFINED As String = "The selected price category is not defined in the database."
Public Const ERROR_GENERAL As String = "Error in operating 3rd party tables"
Public Const ERROR_NEED_NUMBER_VALUE As String = "Only numeric value is accepted in this field"

Public Const STR_MSG_INSTALL_OK As String = "Initialized data has been installed successfully."
Public Const STR_MSG_INSTALL_FAIL As String = "Failed to install the initialized data!"
Public Const STR_MSG_UNINSTALL_OK As String = "Data has been successfully removed from 3rd party tables."
Public Const STR_MSG_UNINSTALL_FAIL As String = "Error in removing data from 3rd party tables"
Public Const STR_MSG_CREATEUDF_OK As String = "User Defined Field (UDF) for Genre is created!"
Public Const STR_MSG_CREATEUDF_FAIL As String = "User Defined Field create failure."
Public Const STR_MSG_OPEN_DATASOURCE_FAIL As String = "Connect to Valraria data source failed!"

''' <summary>
''' These values are not listed in numeric order: 203 follows 252, and 222 comes before 221. They
''' are told apart only by value, so all nine must stay distinct.
''' </summary>
Public Const BP_WINDOW_OPEN = 201
Public Const BP_WINDOW_CLOSE = 202
Public Const BP_WINDOW_DCLICK = 226
Public Const BP_WINDOW_OPEN_DB = 252
Public Const BP_WINDOW_ROW_CHANGED = 203
Public Const BP_WINDOW_ADDR_OPEN = 220
Public Const BP_WINDOW_ADDR_CLOSED = 222
Public Const BP_WINDOW_ADDR_CREATED = 221
Public Const BP_WINDOW_MAX_EXIT = 224
''' <summary>
''' GetProperties returns this value for property 0.
''' </summary>
Public Const BP_WINDOW_POSITION_BOTTOM_RIGHT = 3

''' <summary>
''' The note type has both a name and a numeric code. Unlike the untyped IDs above, the code is
''' declared As Integer.
''' </summary>
Public Const NOTE_TYPE_VIDEO_STR As String = "Video"
Public Const NOTE_TYPE_VIDEO_CODE As Integer = 0
End Module
