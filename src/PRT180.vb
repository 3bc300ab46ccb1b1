' Gathers a year range, a month range and a number range through write-only properties, runs the
' stored procedure sp_PRT180 with them, and returns the rows in a DataSet table named LogBal.
' Callers set the properties they need and then call CreateDataSet. Fields that are never set go
' to the procedure as empty strings, except the end number, which starts as Chr(255). Errors are
' shown in a message box instead of being thrown.
Option Strict On

Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class PRT180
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
            ' The end bound always gets a trailing Chr(255), so setting EndNo to "D05" sends "D05"
            ' & Chr(255) as @EndDepNo.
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
            ' Pads a single-digit month, so "3" is sent as "03"; two-character and empty values
            ' pass through unchanged.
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
        ' With no EndNo set, the end bound is the lone Chr(255) rather than an empty string.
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
                .CommandText = "sp_PRT180"
                .Parameters.Add("@BegYear", SqlDbType.NVarChar, 4).Value = mStrBegYear
                .Parameters.Add("@EndYear", SqlDbType.NVarChar, 4).Value = mStrEndYear
                .Parameters.Add("@BegMon", SqlDbType.NVarChar, 2).Value = mstrBegMon
                .Parameters.Add("@EndMon", SqlDbType.NVarChar, 2).Value = mstrEndMon
                .Parameters.Add("@BegDepNo", SqlDbType.NVarChar, 10).Value = mStrBegNo
                .Parameters.Add("@EndDepNo", SqlDbType.NVarChar, 10).Value = mStrEndNo
            End With
            'Set data adapter
            objDa.SelectCommand = objCmd
            ' If Open or Fill throws, the Catch shows the message and the method still returns the
            ' DataSet, which has no LogBal table when Open was the step that failed.
            objDa.Fill(objDs, "LogBal")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "訊息", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            objConn.Close()
        End Try

        Return objDs

    End Function

End Class
