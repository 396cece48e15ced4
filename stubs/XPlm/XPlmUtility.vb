' Replaces the host library XPlmUtility: the two debug views, plain Windows Forms.
Imports System.Windows.Forms
Imports XPlmComDataTypes

Namespace XPlmUtility

    Public Class frmDebug
        ''' <summary>Shows the text in a read-only box until the form is closed.</summary>
        Public Shared Sub ShowDebugForm(text As String, flag As Boolean)
            Using form As New Form With {.Text = "Debug", .Width = 640, .Height = 480}
                form.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = text})
                form.ShowDialog()
            End Using
        End Sub
    End Class

    Public Class frmStructureDebug
        ''' <summary>Shows the document tree, or its XML text when asXml is True.</summary>
        Public Shared Sub ShowDialogEx(doc As CXPlmDocument, asXml As Boolean)
            Using form As New Form With {.Text = "Structure", .Width = 640, .Height = 480}
                If asXml Then
                    form.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = doc.toXMLString()})
                Else
                    Dim tree As New TreeView With {.Dock = DockStyle.Fill}
                    tree.Nodes.Add(ToNode(doc))
                    tree.ExpandAll()
                    form.Controls.Add(tree)
                End If
                form.ShowDialog()
            End Using
        End Sub

        Private Shared Function ToNode(doc As IXPlmDocument) As TreeNode
            Dim node As New TreeNode(If(doc.ParameterList?.FieldCollection?.getItemByName2("ModelName"), "Document"))
            If doc.ParameterList IsNot Nothing Then
                For Each line As String In doc.ParameterList.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                    node.Nodes.Add(line.Trim())
                Next
            End If
            If doc.Children IsNot Nothing Then
                For Each child As IXPlmDocument In doc.Children
                    node.Nodes.Add(ToNode(child))
                Next
            End If
            Return node
        End Function
    End Class

End Namespace
