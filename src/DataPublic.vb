Imports System.Data.SqlClient
Imports System.Data

''' <summary>
''' 資料庫層之最外層及最高層
''' </summary>
''' <remarks></remarks>
Public Class DataPublic
    Inherits DataObject

    ''' <summary>
    ''' Update/Insert/Delete資料
    ''' </summary>
    ''' <param name="cnnString">String:資料庫連接字串</param>
    ''' <param name="cmd">SqlCommand:SqlCommand物件</param>
    ''' <returns>Integer:回傳影響資料筆數</returns>
    ''' <remarks></remarks>
    Public Function RunSPExcute(ByVal cnnString As String, ByVal cmd As SqlCommand) As Integer

        ' Runs cmd on a new connection as a stored procedure, so CommandText must be a procedure
        ' name; any CommandType the caller set is overwritten.
        Dim intResult As Integer = 0

        Dim cnn As New SqlConnection(cnnString)

        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = cnn

        cnn.Open()

        Try
            intResult = cmd.ExecuteNonQuery()
        Finally
            cnn.Close()
        End Try

        Return intResult
    End Function

    ''' <summary>
    ''' 查詢資料(並傳回DataSet型態的資料)
    ''' </summary>
    ''' <param name="cnnString">String:資料庫連接字串</param>
    ''' <param name="cmd">SqlCommand:SqlCommand物件</param>
    ''' <returns>DataSet:傳回DataSet的資料</returns>
    ''' <remarks></remarks>
    Public Function RunSPDataSet(ByVal cnnString As String, ByVal cmd As SqlCommand) As DataSet

        Dim ds As New DataSet
        Dim cnn As New SqlConnection(cnnString)
        ' Unlike the other two methods, CommandType is left as the caller set it.
        Dim da As New SqlDataAdapter(cmd)

        cmd.Connection = cnn
        ' Because the connection is opened before Fill, Fill leaves it open, so the Close below is
        ' still needed.
        cnn.Open()

        ' A fill error reaches the caller after the connection is closed.
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' 查詢資料(並傳回單一結果的資料)
    ''' </summary>
    ''' <param name="cnnString">String:資料庫連接字串</param>
    ''' <param name="cmd">SqlCommand:SqlCommand物件</param>
    ''' <returns>Object:傳回資料</returns>
    ''' <remarks></remarks>
    Public Function RunSPScalar(ByVal cnnString As String, ByVal cmd As SqlCommand) As Object

        Dim cnn As New SqlConnection(cnnString)

        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = cnn
        cnn.Open()

        ' Returns the first column of the first row; Nothing when no rows come back.
        Dim objResult As Object
        Try
            objResult = cmd.ExecuteScalar()
        Finally
            cnn.Close()
        End Try

        Return objResult

    End Function

End Class
