''' <summary>
''' Declares what a data store must provide to a video rental program: opening and closing a
''' connection with optional credentials, loading videos and the pricing, rating and genre tables,
''' checking videos out and in, and adding, updating, fetching and deleting single video rows. Most
''' members report success as a Boolean, while GetVideoCheckOutInfo passes its details back through
''' ByRef parameters.
''' </summary>
Public Interface IDataAccess
    ' Property information
    ReadOnly Property UDF_Created() As Boolean
    ReadOnly Property BPView_Initialized() As Boolean
    ' Database related members
    Function Open(Optional ByVal UID As String = "", Optional ByVal Pwd As String = "") As Boolean
    Sub Close()
    Function LoadVideos(Optional ByVal CustomerId As String = "", Optional ByVal ContactNo As Short = 0) As DataSet
    Function LoadPricing() As DataTable
    Function LoadRating() As DataTable
    Function LoadGenre() As DataTable
    ' Video rental management related members
    Function CheckOut(ByVal VideoId As String, ByVal CustomerId As String, ByVal ContactNo As Short, ByVal CheckOutDate As Date, ByVal DaysOfRental As Integer) As Boolean
    Function CheckIn(ByVal VideoId As String, ByVal CheckInDate As Date) As Boolean
    Function DeleteVideo(ByVal VideoId As String) As Boolean
    Function AddVideo(ByVal VideoDataRow As DataRow) As Boolean
    Function UpdateVideo(ByVal VideoDataRow As DataRow) As Boolean
    Function GetVideo(ByVal VideoId As String) As DataRow
    ''' <summary>
    ''' DueDate comes back as a String, while RentalDate comes back as a Date.
    ''' </summary>
    Function GetVideoCheckOutInfo(ByVal VideoId As String, ByRef RentalDate As Date, ByRef DueDate As String, ByRef CustomerId As String, ByRef ContactNo As Short) As Boolean
    Function CreateVideoDataRow() As DataRow
    ' BPView related members
    Function InstallBPViewData(ByVal DataFile As String) As Boolean
    Function UninstallBPViewData() As Boolean
    Function CreateUserDefinedField() As Boolean
End Interface
