' A rename dialog: the first text placed in the model-name box is taken as the original file name,
' and every later edit is checked against it, with an error icon shown and OK disabled until the
' new name passes all checks in checkFileName.
Option Strict On

Public Class RenameInputUI
    Dim originalFileName As String = ""
    ''' <summary>
    ''' Stays True until the first TextChanged, so only the first text put into the box becomes the
    ''' original name.
    ''' </summary>
    Dim initialValue As Boolean = True


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub RenameInputUI_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim msg As String = MGlobal.xplmApp.GetMessage("PDMP0104")
        Dim msg2 As String = MGlobal.xplmApp.GetMessage("PDMP0105")
        Me.Text = msg2
        ' originalFileName is filled here only if the text box was set before the form loads;
        ' otherwise the label gets an empty name.
        Label1.Text = String.Format(msg, originalFileName)
    End Sub

    Private Sub TextBox_ModelName_TextChanged(sender As Object, e As EventArgs) Handles TextBox_ModelName.TextChanged
        Dim newName As String = TextBox_ModelName.Text
        ' On that first change the new name equals the original, so the first check fails and OK
        ' starts disabled.
        If initialValue Then
            initialValue = False
            originalFileName = newName
        End If

        Dim error_message As String = checkFileName(originalFileName, newName)
        If String.IsNullOrEmpty(error_message) Then
            Me.ErrorProvider_ModelName.Clear()
            Button_OK.Enabled = True
        Else
            ErrorProvider_ModelName.SetError(TextBox_ModelName, error_message)
            Button_OK.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Returns the first failing check's message, or an empty string when the name is acceptable.
    ''' </summary>
    Private Function checkFileName(ByVal origName As String,
                                   ByVal newName As String) As String

        Dim error_message As String = ""
        If MUtilities.stringEqualsIgnoreCase(origName, newName) Then
            error_message = MGlobal.xplmApp.GetMessage("PDMP0106")
            Return error_message
        End If

        ' Names of more than 31 characters are rejected.
        If newName.Length > 31 Then
            error_message = MGlobal.xplmApp.GetMessage("PDMP0107")
            Return error_message
        End If

        For Each ch As Char In System.IO.Path.GetInvalidFileNameChars
            If newName.Contains(ch) Then
                error_message = MGlobal.xplmApp.GetMessage("PDMP0108")
                Return error_message
            End If
        Next

        ' The extension is the text after the last dot of the original name, e.g. "bolt.prt" gives
        ' "prt". A name without dots makes the whole name the extension. Its case may change.
        Dim splitNames() As String = origName.Split(".".ToCharArray)
        Dim fileType As String = splitNames(splitNames.Length - 1)

        ' With original "bolt.prt", "nut.PRT" passes and returns the empty message, while
        ' "nut.asm" fails.
        If newName.EndsWith("." & fileType, StringComparison.OrdinalIgnoreCase) = False Then
            error_message = MGlobal.xplmApp.GetMessage("PDMP0109")
            Return error_message
        End If

        Return error_message
    End Function

End Class
