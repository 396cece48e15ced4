' Replaces the host library of XPLM dialogs used by the C# tool (namespaces XPlmDialogs and
' com.xplm.XPlmDotNetDialogs.UserControls): plain Windows Forms dialogs.
Imports System.Windows.Forms

Namespace XPlmDialogs

    Public Class MessageBoxButton
        Public Sub New(id As String, caption As String, buttonColorStyle As XPlmMessageBox.buttonColorStyle, standardCloseButton As Boolean, isEnabled As Boolean, isCancelButton As Boolean)
            Me.ID = id
            Me.Caption = caption
            Me.IsEnabled = isEnabled
            Me.IsCancelButton = isCancelButton
        End Sub
        Public ReadOnly Property ID As String
        Public ReadOnly Property Caption As String
        Public ReadOnly Property IsEnabled As Boolean
        Public ReadOnly Property IsCancelButton As Boolean
    End Class

    Public Class XPlmMessageBoxModel
        Public Property Text As String
        Public Property Title As String
        Public Property ButtonList As List(Of MessageBoxButton)
        Public Property ComboRadioBoxList As List(Of com.xplm.XPlmDotNetDialogs.UserControls.ComboRadioBox)
        Public Property SelectedButton As MessageBoxButton
        Public Property ComboBoxSelection As List(Of com.xplm.XPlmDotNetDialogs.UserControls.ComboRadioBoxItem)
    End Class

    Public Class XPlmMessageBox
        Public Enum buttonColorStyle
            BUTTON_COLOR_STYLE_BLUE
            BUTTON_COLOR_STYLE_GREY
        End Enum
        Public Enum comboRadioType
            RADIOBOXES_AS_ROWS_WITH_OPTIONAL_LABELS
        End Enum
        Public Enum PictureArt
            XPLM_ART_QUESTION
            XPLM_ART_NO_PICTURE
            XPLM_ART_ERROR
        End Enum

        ''' <summary>Shows the text, one radio button per item and the buttons; returns the model with the choice.</summary>
        Public Shared Function Show(model As XPlmMessageBoxModel, art As PictureArt, owner As IntPtr) As XPlmMessageBoxModel
            Using form As New Form With {.Text = model.Title, .Width = 480, .Height = 320, .StartPosition = FormStartPosition.CenterScreen}
                Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .AutoScroll = True}
                panel.Controls.Add(New Label With {.Text = model.Text, .AutoSize = True, .MaximumSize = New Drawing.Size(440, 0)})
                Dim radios As New List(Of KeyValuePair(Of RadioButton, com.xplm.XPlmDotNetDialogs.UserControls.ComboRadioBoxItem))
                For Each box In If(model.ComboRadioBoxList, New List(Of com.xplm.XPlmDotNetDialogs.UserControls.ComboRadioBox))
                    For Each item In box.ComboRadioBoxItemLists
                        Dim radio As New RadioButton With {.Text = item.Text, .AutoSize = True, .Checked = radios.Count = 0}
                        radios.Add(New KeyValuePair(Of RadioButton, com.xplm.XPlmDotNetDialogs.UserControls.ComboRadioBoxItem)(radio, item))
                        panel.Controls.Add(radio)
                    Next
                Next
                For Each b As MessageBoxButton In If(model.ButtonList, New List(Of MessageBoxButton))
                    Dim chosen As MessageBoxButton = b
                    Dim button As New Button With {.Text = b.Caption, .Enabled = b.IsEnabled}
                    AddHandler button.Click, Sub()
                                                 model.SelectedButton = chosen
                                                 form.Close()
                                             End Sub
                    If b.IsCancelButton Then form.CancelButton = button
                    panel.Controls.Add(button)
                Next
                form.Controls.Add(panel)
                form.ShowDialog()
                model.ComboBoxSelection = radios.Where(Function(r) r.Key.Checked).Select(Function(r) r.Value).ToList()
            End Using
            Return model
        End Function

        Public Shared Sub Show(message As String, art As PictureArt, title As String, owner As IntPtr)
            MessageBox.Show(message, title, MessageBoxButtons.OK, If(art = PictureArt.XPLM_ART_ERROR, MessageBoxIcon.Error, MessageBoxIcon.None))
        End Sub
    End Class

    Public Class XPlmInputBox
        ''' <summary>The entered text; Nothing when cancelled.</summary>
        Public Shared Function Show(title As String, message As String, defaultValue As Object, owner As IntPtr) As String
            Dim text As String = Interaction.InputBox(message, title, If(defaultValue?.ToString(), ""))
            Return If(text = "", Nothing, text)
        End Function
    End Class

End Namespace

Namespace com.xplm.XPlmDotNetDialogs.UserControls

    Public Class ComboRadioBoxItem
        Public Sub New(id As String, text As String, isEnabled As Boolean, isVisible As Boolean)
            Me.ID = id
            Me.Text = text
        End Sub
        Public ReadOnly Property ID As String
        Public ReadOnly Property Text As String
    End Class

    Public Class ComboRadioBox
        Public Sub New(id As String, labelText As String, showType As XPlmDialogs.XPlmMessageBox.comboRadioType, comboRadioBoxItemLists As List(Of ComboRadioBoxItem), defaultItem As ComboRadioBoxItem, requiresSelection As Boolean, isEnabled As Boolean)
            Me.ComboRadioBoxItemLists = comboRadioBoxItemLists
        End Sub
        Public ReadOnly Property ComboRadioBoxItemLists As List(Of ComboRadioBoxItem)
    End Class

End Namespace
