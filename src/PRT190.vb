' Takes year, month and number bounds through write-only properties, passes them to the stored
' procedure sp_PRT190, and collects the result into a DataSet table named LogBal. The properties
' must be set before CreateDataSet is called. Any bound left unset is sent as an empty string,
' apart from the end number, which defaults to Chr(255). Failures are reported in a message box
' and are not thrown to the caller.
Option Strict On

Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class PRT190
    Inherits DataObject

    Dim mStrBegYear As String
    Dim mStrEndYear As String
    Dim mstrBegMon As String
    Dim mstrEndMon As String
    Dim mStrBegNo As String
    Dim mStrEndNo As String

    Public WriteOnly Property BegNo() As String
        Set(ByVal Value As String)
            mStrBegNo = Value
        End Set
    End Property

    Public WriteOnly Property EndNo() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended to whatever is set, so EndNo = "D05" reaches @EndDepNo as "D05"
            ' & Chr(255).
            mStrEndNo = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property BegYear() As String
        Set(ByVal Value As String)
            mStrBegYear = Value
        End Set
    End Property

    Public WriteOnly Property EndYear() As String
        Set(ByVal Value As String)
            mStrEndYear = Value
        End Set
    End Property

    Public WriteOnly Property BegMon() As String
        Set(ByVal Value As String)
            mstrBegMon = Value
            ' A one-character month gets a leading zero ("7" becomes "07"); longer or empty values
            ' are stored as given.
            If mstrBegMon.Length = 1 Then
                mstrBegMon = "0" & mstrBegMon
            End If
        End Set
    End Property

    Public WriteOnly Property EndMon() As String
        Set(ByVal Value As String)
            mstrEndMon = Value
            If mstrEndMon.Length = 1 Then
                mstrEndMon = "0" & mstrEndMon
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        mStrBegYear = ""
        mStrEndYear = ""
        mstrBegMon = ""
        mstrEndMon = ""
        mStrBegNo = ""
        ' Without an EndNo call, @EndDepNo carries only Chr(255).
        mStrEndNo = Chr(255)
    End Sub

    Public Function CreateDataSet() As DataSet

        Dim objConn As New SqlConnection(ConnectionString)
        Dim objCmd As New SqlCommand
        Dim objDa As New SqlDataAdapter
        Dim objDs As New DataSet


        Try

            'Open
            With objCmd
                objConn.Open()
                .Connection = objConn
                .CommandType = CommandType.StoredProcedure
            End With
            'Set command
            With objCmd
                .CommandText = "sp_PRT190"
                .Parameters.Add("@BegYear", SqlDbType.NVarChar, 4).Value = mStrBegYear
                .Parameters.Add("@EndYear", SqlDbType.NVarChar, 4).Value = mStrEndYear
                .Parameters.Add("@BegMon", SqlDbType.NVarChar, 2).Value = mstrBegMon
                .Parameters.Add("@EndMon", SqlDbType.NVarChar, 2).Value = mstrEndMon
                .Parameters.Add("@BegDepNo", SqlDbType.NVarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.NVarChar, 10).Value = mStrEndNo
            End With
            'Set data adapter
            objDa.SelectCommand = objCmd
            ' A failure in Open or Fill is caught below and the DataSet is still returned; when
            ' Open failed it holds no LogBal table.
            objDa.Fill(objDs, "LogBal")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            objConn.Close()
        End Try

        Return objDs

    End Function
End Class
