' Stores and reads the user identity for the current thread. SetPrincipal installs a
' GenericPrincipal with the single role GenericUser, and GetCurrentUserNo returns that principal's
' name.
Option Strict On
Imports System.Security.Principal
Imports System.Threading

Public Class WinAppHelper

    Public Sub New()

    End Sub

    Public Sub SetPrincipal(ByVal name As String)
        ' 設定全域的 Principal 類別物件: 
        Dim roleArray() As String = {"GenericUser"}
        Dim GenericIdentity As New GenericIdentity(name)
        Dim GenericPrincipal As New GenericPrincipal(GenericIdentity, roleArray)

        ' 將  GenericPrincipal 設成目前執行緒的 Principal。
        Thread.CurrentPrincipal = GenericPrincipal
    End Sub

    Public Shared ReadOnly Property GetCurrentUserNo() As String
        Get
            ' Reads the calling thread's principal, so it reflects SetPrincipal only when that ran
            ' on this thread.
            Return Thread.CurrentPrincipal.Identity.Name
        End Get
    End Property
End Class
