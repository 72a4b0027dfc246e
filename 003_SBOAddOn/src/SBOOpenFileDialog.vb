' Wraps a Windows Forms file picker. The constructor stores the start folder and filter,
' ShowDialog shows the picker modally, and File returns the chosen path.
Imports System.Windows.Forms

Public Class SBOOpenFileDialog

#Region " Variables "
    Private strInitDir As String
    Private strFilter As String
    Private strFile As String
#End Region

#Region " Constructors & Destructors "
    Public Sub New(Optional Path As String = "", Optional Filter As String = "")
        strInitDir = Path
        strFilter = Filter
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property File() As String
        Get
            Return strFile
        End Get
    End Property

#End Region

#Region " Functions and Procedures "
    Public Sub ShowDialog()
        Dim objDialog As New OpenFileDialog()

        objDialog.InitialDirectory = strInitDir
        objDialog.Filter = strFilter

        ' File changes only on OK, so a cancel keeps the previous choice, which is Nothing before
        ' any choice is made.
        If objDialog.ShowDialog() = DialogResult.OK Then
            strFile = objDialog.FileName
        End If
    End Sub
#End Region

End Class
