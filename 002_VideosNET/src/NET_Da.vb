''' <summary>
''' Implements the IDataAccess contract that ModMain reaches through g_DataAccess for video rows,
''' pricing, genre and rating tables, rentals, returns, setup and connection handling. Every
''' function and property body is empty, so each returns its type's default: False for Boolean
''' results, Nothing for DataRow, DataTable and DataSet results. The constructor ignores its
''' DataAccessMgr argument, and GetVideoCheckOutInfo leaves its ByRef outputs as the caller passed
''' them. With this class active, AddVideo, UpdateVideo, DeleteVideo, CheckIn and CheckOut return
''' False, so the ModMain handlers show their "Error in operating 3rd party tables" message and do
''' not change the window.
''' </summary>
Public Class NET_Da
    Implements IDataAccess

    Public Sub New(ByVal DaMgr As DataAccessMgr)

    End Sub
    Public Function AddVideo(ByVal VideoDataRow As System.Data.DataRow) As Boolean Implements IDataAccess.AddVideo

    End Function

    Public ReadOnly Property BPView_Initialized() As Boolean Implements IDataAccess.BPView_Initialized
        Get

        End Get
    End Property

    Public Function CheckIn(ByVal VideoId As String, _
                            ByVal CheckInDate As Date) As Boolean Implements IDataAccess.CheckIn

    End Function

    Public Function CheckOut(ByVal VideoId As String, _
                             ByVal CustomerId As String, _
                             ByVal ContactNo As Short, _
                             ByVal CheckOutDate As Date, _
                             ByVal DaysOfRental As Integer) As Boolean Implements IDataAccess.CheckOut

    End Function

    Public Sub Close() Implements IDataAccess.Close

    End Sub

    Public Function CreateVideoDataRow() As System.Data.DataRow Implements IDataAccess.CreateVideoDataRow

    End Function

    Public Function DeleteVideo(ByVal VideoId As String) As Boolean Implements IDataAccess.DeleteVideo

    End Function

    Public Function GetVideo(ByVal VideoId As String) As System.Data.DataRow Implements IDataAccess.GetVideo

    End Function

    Public Function LoadPricing() As System.Data.DataTable Implements IDataAccess.LoadPricing

    End Function

    Public Function LoadVideos(Optional ByVal CustomerId As String = "", Optional ByVal ContactNo As Short = 0) As System.Data.DataSet Implements IDataAccess.LoadVideos

    End Function

    Public Function Open(Optional ByVal UID As String = "", Optional ByVal Pwd As String = "") As Boolean Implements IDataAccess.Open

    End Function

    Public ReadOnly Property UDF_Created() As Boolean Implements IDataAccess.UDF_Created
        Get

        End Get
    End Property

    Public Function UpdateVideo(ByVal VideoDataRow As System.Data.DataRow) As Boolean Implements IDataAccess.UpdateVideo

    End Function
    Public Function InstallBPViewData(ByVal DataFile As String) As Boolean Implements IDataAccess.InstallBPViewData

    End Function
    Public Function UninstallBPViewData() As Boolean Implements IDataAccess.UninstallBPViewData

    End Function
    Public Function LoadGenre() As System.Data.DataTable Implements IDataAccess.LoadGenre

    End Function
    Public Function LoadRating() As System.Data.DataTable Implements IDataAccess.LoadRating

    End Function
    Public Function GetVideoCheckOutInfo(ByVal VideoId As String, ByRef RentalDate As System.DateTime, ByRef DueDate As String, ByRef CuId As String, ByRef CuNo As Short) As Boolean Implements IDataAccess.GetVideoCheckOutInfo

    End Function
    Public Function CreateUserDefinedField() As Boolean Implements IDataAccess.CreateUserDefinedField

    End Function
End Class
