' Builds the objects the rest of the program uses to reach video rental data. The class is created
' from a host application object and a current-record object. It keeps both and passes itself to
' whichever data access class its factory creates, so that class can use the same host objects. It
' also shapes the empty DataTables and the DataSet the forms bind to. It fills two fixed lookup
' tables for combo boxes. It formats dates and times as text for database queries, and it picks
' the data access method from the current database path.
Option Strict On
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports MaAccessLib 'MaAccess for COM Dynamic Link Library
Imports Interop.MaxWinLib

Public Class DataAccessMgr

#Region "Enumeration"
    Public Enum DataAccessType
        ODBC_DataAccess
        MaAccess_DataAccess
        ValrariaNET_DataAccess
    End Enum
    Public Enum DBEngineType
        SQL_Server
        Pervasive
    End Enum
#End Region

#Region "Shared Member Variablers"
    Public Shared LastError As String
#End Region

#Region "Private Member Variables"
    ''' <summary>
    ''' These are set once in the constructor and never replaced. The Friend properties below return
    ''' these same references to the data access classes created by the factory.
    ''' </summary>
    Private m_MaxApp As Interop.MaxWinLib.Application
    Private m_MaxRec As Interop.MaxWinLib.CurrentRecord
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Stores both references exactly as given. No method here checks them for Nothing, so
    ''' QueryDBEngineType and CreateUserDefinedField need a live application object.
    ''' </summary>
    <CLSCompliant(False)> _
    Sub New(ByVal MaxApp As Interop.MaxWinLib.Application, ByVal MaxRec As Interop.MaxWinLib.CurrentRecord)
        m_MaxApp = MaxApp
        m_MaxRec = MaxRec
    End Sub
#End Region

#Region "Friend Property"
    Friend ReadOnly Property MaxApp() As Interop.MaxWinLib.Application
        Get
            Return m_MaxApp
        End Get
    End Property

    Friend ReadOnly Property MaxRec() As Interop.MaxWinLib.CurrentRecord
        Get
            Return m_MaxRec
        End Get
    End Property
#End Region

#Region "Public Method"
    ''' <summary>
    ''' Factory Method
    ''' </summary>
    ''' <remarks>when you add a new database engine (say DB2), add the code here</remarks>
    Public Function CreateDataAccessObject(Optional ByVal AccessType As DataAccessType = DataAccessType.ODBC_DataAccess) As IDataAccess
        ' Each data access class receives this manager, not the raw host objects. An enum value
        ' outside the three members falls to Case Else, and the caller gets Nothing.
        Select Case AccessType
            Case DataAccessType.MaAccess_DataAccess
                Return New COM_Da(Me)
            Case DataAccessType.ValrariaNET_DataAccess
                Return New NET_Da(Me)
            Case DataAccessType.ODBC_DataAccess
                Return New ODBC_Da(Me)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function CreateVideoDataTable() As System.Data.DataTable
        Dim VideoTable As New System.Data.DataTable
        VideoTable.TableName = "Videos"

        With VideoTable.Columns
            Dim Col As System.Data.DataColumn
            Col = .Add("VideoId", GetType(String))
            Col.AllowDBNull = False : Col.Unique = True
            Col = .Add("Title", GetType(String))
            Col.AllowDBNull = False : Col.Unique = False
            Col = .Add("Director", GetType(String))
            Col.AllowDBNull = True : Col.Unique = False
            Col = .Add("Year", GetType(System.Int16))
            ' Year cannot be null. The default of 0 lets a new row be added before a year is typed
            ' in.
            Col.AllowDBNull = False : Col.Unique = False : Col.DefaultValue = 0 'supress the datavalidation
            Col = .Add("Rating", GetType(String))
            Col.AllowDBNull = True : Col.Unique = False
            Col = .Add("Genre", GetType(String))
            Col.AllowDBNull = True : Col.Unique = False
            Col = .Add("Category", GetType(String))
            Col.AllowDBNull = False : Col.Unique = False
            Col = .Add("CheckFlag", GetType(System.Int16))
            ' CheckFlag has no default and cannot be null, so a caller must set it before
            ' Rows.Add. Otherwise the add throws a NoNullAllowedException.
            Col.AllowDBNull = False : Col.Unique = False

            ' Setting VideoId as the primary key also makes Rows.Find work by video id. A second
            ' row with the same id is rejected when it is added.
            VideoTable.PrimaryKey = New System.Data.DataColumn() {.Item("VideoId")}
        End With

        Return VideoTable
    End Function

    Public Function CreateRentalHistoryDataTable() As System.Data.DataTable
        Dim RentalTable As New System.Data.DataTable
        RentalTable.TableName = "RentalHistory"

        ' This table has no primary key. The same video can appear in many rows, one for each
        ' rental, and the three date columns accept nulls.
        With RentalTable.Columns
            Dim Col As System.Data.DataColumn
            Col = .Add("VideoId", GetType(String))
            Col.AllowDBNull = False
            Col = .Add("CustomerId", GetType(String))
            Col.AllowDBNull = False
            Col = .Add("ContactNo", GetType(System.Int16))
            Col.AllowDBNull = False
            Col = .Add("RentalDate", GetType(DateTime))
            Col = .Add("DueDate", GetType(DateTime))
            Col = .Add("ReturnDate", GetType(DateTime))
        End With

        Return RentalTable
    End Function

    Public Function CreatePricingDataTable() As System.Data.DataTable
        Dim PricingTable As New System.Data.DataTable
        PricingTable.TableName = "Pricing"

        With PricingTable.Columns
            Dim Col As System.Data.DataColumn
            Col = .Add("Category", GetType(String))
            Col.AllowDBNull = False : Col.Unique = True
            Col = .Add("Day1", GetType(System.Decimal))
            ' Every DayN column defaults to -1 the same way. A new pricing row that sets only Day1
            ' keeps -1 in Day2 through Day5.
            Col.DefaultValue = -1D '-1 mean not assign
            Col = .Add("Day2", GetType(System.Decimal))
            Col.DefaultValue = -1D
            Col = .Add("Day3", GetType(System.Decimal))
            Col.DefaultValue = -1D
            Col = .Add("Day4", GetType(System.Decimal))
            Col.DefaultValue = -1D
            Col = .Add("Day5", GetType(System.Decimal))
            Col.DefaultValue = -1D
            ' Category is also the primary key, so there can be at most one pricing row per
            ' category.
            PricingTable.PrimaryKey = New System.Data.DataColumn() {.Item("Category")}
        End With

        Return PricingTable
    End Function

    Public Function CreateBPViewDataSet() As System.Data.DataSet
        Dim dataSet As New System.Data.DataSet()
        dataSet.Tables.Add(CreateVideoDataTable())
        dataSet.Tables.Add(CreateRentalHistoryDataTable())

        'Create a data relation
        Dim VideoIdColumnOfVideoTable As System.Data.DataColumn = dataSet.Tables("Videos").Columns("VideoId")
        ' These lookups only work because the two Create methods name their tables "Videos" and
        ' "RentalHistory" and both have a VideoId column.
        Dim VideoIdColumnOfRentalHistoryTable As System.Data.DataColumn = dataSet.Tables("RentalHistory").Columns("VideoId")

        ' With the default constructor arguments, adding this relation puts a unique constraint on
        ' Videos.VideoId and a foreign key on RentalHistory.VideoId. A rental row whose VideoId
        ' has no matching video row is then rejected.
        Dim relation As New System.Data.DataRelation("VideoRental", VideoIdColumnOfVideoTable, VideoIdColumnOfRentalHistoryTable)
        dataSet.Relations.Add(relation)

        Return dataSet
    End Function
#End Region

#Region "Friend Method"
    Friend Function GetSerialNo() As String
        ' Reads the clock once, so every part of the string comes from the same instant. Calls
        ' made within the same millisecond return equal strings.
        Dim dt As DateTime = Now
        Return dt.Year.ToString("0000") & "-" & _
            dt.Month.ToString("00") & "-" & _
            dt.Day.ToString("00") & " " & _
            dt.Hour.ToString("00") & ":" & _
            dt.Minute.ToString("00") & ":" & _
            dt.Second.ToString("00") & "." & _
            dt.Millisecond.ToString("000")
    End Function

    '"YYYY-MM-DD"
    Friend Function GetODBCDateString(ByVal MyDate As DateTime) As String
        ' Each part is zero-padded, so the text always has the fixed width of the comment above.
        ' For example, month 3 and day 7 become "03" and "07".
        Return MyDate.Year.ToString("0000") & "-" & _
            MyDate.Month.ToString("00") & "-" & _
            MyDate.Day.ToString("00")
    End Function

    '"YYYY-MM-DD HH:MM:SS"
    Friend Function GetODBCDateTimeString(ByVal MyDate As DateTime) As String
        ' The same padding applies to the time, so 9 hours 5 minutes 3 seconds gives "09:05:03".
        ' Milliseconds are left out, unlike in GetSerialNo.
        Return MyDate.Year.ToString("0000") & "-" & _
            MyDate.Month.ToString("00") & "-" & _
            MyDate.Day.ToString("00") & " " & _
            MyDate.Hour.ToString("00") & ":" & _
            MyDate.Minute.ToString("00") & ":" & _
            MyDate.Second.ToString("00")
    End Function
#End Region

#Region "Utility Methods"
    Public Function QueryDBEngineType() As DBEngineType
        Dim DBPath As String = m_MaxApp.GetCurrentDBPath
        ' The prefix test ignores case, so "dsn:" and "DSN:" both mean SQL_Server. Any other path
        ' is treated as Pervasive.
        If DBPath.Substring(0, 4).ToUpper = "DSN:" Then
            Return DBEngineType.SQL_Server
        Else
            Return DBEngineType.Pervasive
        End If
    End Function

    ''' <summary>
    ''' Always returns a single-element array: ODBC for Pervasive, MaAccess for SQL Server. The
    ''' ValrariaNET option is never offered here.
    ''' </summary>
    Public Function SupportedDataAccessMethod() As DataAccessType()
        If QueryDBEngineType() = DBEngineType.Pervasive Then
            Dim Result(0) As DataAccessType
            Result(0) = DataAccessType.ODBC_DataAccess
            Return Result
        Else
            Dim Result(0) As DataAccessType
            Result(0) = DataAccessType.MaAccess_DataAccess
            Return Result
        End If
    End Function
    ''' <summary>
    ''' Returns the host's Boolean result unchanged. The field it registers is named Genre, the same
    ''' as the Genre column in the Videos table.
    ''' </summary>
    Public Function CreateUserDefinedField() As Boolean
        ' The current user comes from the same application object that is asked to add the field.
        Return m_MaxApp.AddNewUDF("Genre", "Alphanumeric", 512, 64, False, m_MaxApp.GetCurrentUser, "Video Genre field in BPView Sample")
    End Function
#End Region

#Region "Combo Data Table"
    Public Function LoadGenre() As DataTable
        Dim GenreTable As New DataTable
        GenreTable.TableName = "Genre"

        With GenreTable.Columns
            Dim Col As System.Data.DataColumn
            Col = .Add("Title", GetType(String))
            Col.AllowDBNull = False : Col.Unique = True
        End With

        ' The first row is a single space, so the combo can offer a blank choice. That matches the
        ' Genre column in Videos, which allows nulls.
        Dim Row As DataRow = GenreTable.NewRow()
        Row(0) = " "
        GenreTable.Rows.Add(Row)
        ' Rows are added in display order. Because Title is unique, adding a name that is already
        ' in the list would throw a ConstraintException.
        Row = GenreTable.NewRow()
        Row(0) = "Comedy"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Drama"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Action"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Travel"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Instructional"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Fitness"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Documentary"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Sports"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Romance"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Horror"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Children"
        GenreTable.Rows.Add(Row)
        Row = GenreTable.NewRow()
        Row(0) = "Adult"
        GenreTable.Rows.Add(Row)

        Return GenreTable
    End Function

    Public Function LoadRating() As DataTable
        Dim RatingTable As New DataTable
        RatingTable.TableName = "Rating"

        'Construct Column
        With RatingTable.Columns
            Dim Col As System.Data.DataColumn
            Col = .Add("Title", GetType(String))
            Col.AllowDBNull = False : Col.Unique = True
        End With

        ' As in LoadGenre, the blank row comes first to give an empty choice, which fits the
        ' nullable Rating column.
        Dim Row As DataRow = RatingTable.NewRow()
        Row(0) = " "
        RatingTable.Rows.Add(Row)
        ' Title is unique here too. "Adult" may appear both in this table and in the genre table,
        ' because each table checks only its own rows.
        Row = RatingTable.NewRow()
        Row(0) = "Restricted"
        RatingTable.Rows.Add(Row)
        Row = RatingTable.NewRow()
        Row(0) = "General"
        RatingTable.Rows.Add(Row)
        Row = RatingTable.NewRow()
        Row(0) = "PG-13"
        RatingTable.Rows.Add(Row)
        Row = RatingTable.NewRow()
        Row(0) = "Mature"
        RatingTable.Rows.Add(Row)
        Row = RatingTable.NewRow()
        Row(0) = "Adult"
        RatingTable.Rows.Add(Row)

        Return RatingTable
    End Function
#End Region
End Class
