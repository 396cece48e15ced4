' Plain stand-in for the SOLIDWORKS PDM vault behind the host library PDMPConnector; the vault
' server is not rebuilt. The vault is the folder named by the environment variable PDMPVaultDir
' (its last segment is the vault name). The state of each file (id, folder id, version, lock,
' workflow state, data-card variables) is kept in .vault/state.xml inside the vault, each checked-in
' version as .vault/<FileID>.<Version>. InvokeMethod tells the transaction by the field Transaction
' of the request (PDMPCreoParametricTransaction.xml names it) and answers each request child with
' one response child, in request order. Dialog transactions (showHistory, showFileCard,
' browseFiles) show a plain Windows Forms dialog; browseFolder answers the CAD working directory.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports XPlmComDataTypes

Namespace PDMPConnector

    Public Class CPDMPConnector
        ''' <summary>The workflow states in order; changeState moves a file to the next one.</summary>
        Public Shared ReadOnly States As String() = {"Work in progress", "Released"}
        ''' <summary>Fields of a file row that are not data-card variables.</summary>
        Private Shared ReadOnly FileFields As String() = {"FileID", "FolderID", "ModelFullName", "Version", "mbsLockUser", "mbsLockComputer", "mbsLockPath", "State"}

        Private m_Root As String
        Private m_State As CParameterList

        Private ReadOnly Property Files As IFieldCollectionTable
            Get
                Return m_State.getTable("Files").FieldCollectionTable
            End Get
        End Property

        Public Function InvokeMethod(request As IXPlmDocument) As IXPlmDocument
            m_Root = Environment.GetEnvironmentVariable("PDMPVaultDir").TrimEnd(Path.DirectorySeparatorChar)
            Dim stateFile As String = Path.Combine(m_Root, ".vault", "state.xml")
            Directory.CreateDirectory(Path.GetDirectoryName(stateFile))
            If File.Exists(stateFile) Then
                m_State = CParameterList.FromXml(XElement.Load(stateFile))
            Else
                m_State = New CParameterList
                m_State.TableCollection.Add(New CTable With {.Name = "Files"})
                ' The data card of every file type: variable, its id and the CAD parameter it maps.
                Dim card As New CTable With {.Name = "DataCard"}
                For Each variable As String() In {New String() {"1", "Description", "DESCRIPTION"}, New String() {"2", "Number", "PART_NUMBER"}}
                    Dim row As New CFieldCollection
                    row.AddField("Extension", "*")
                    row.AddField("VariableID", variable(0))
                    row.AddField("Variable", variable(1))
                    row.AddField("BlockName", "CustomProperties")
                    row.AddField("AttributeName", variable(2))
                    card.FieldCollectionTable.Add(row)
                Next
                m_State.TableCollection.Add(card)
            End If

            Dim response As New CXPlmDocument With {.ParameterList = New CParameterList}
            Dim fc As IFieldCollection = response.ParameterList.FieldCollection
            Select Case request.ParameterList.FieldCollection.getItemByName2("Transaction")
                Case "connect"
                    fc.AddField("Vault", Path.GetFileName(m_Root))
                    fc.AddField("VaultFullPath", m_Root)
                    fc.AddField("User", Environment.UserName)
                    fc.AddField("UserFullName", Environment.UserName)
                Case "getVaultViews"
                    Dim views As New CStructure With {.Name = "Result"}
                    views.FieldCollection.AddField(m_Root, Path.GetFileName(m_Root))
                    response.ParameterList.StructureCollection.Add(views)
                Case "browseFiles"
                    fc.AddField("ModelFullName", Choose("Open", Files.Cast(Of IFieldCollection)().Select(Function(f) f.getItemByName2("ModelFullName"))))
                Case "browseFolder"
                    fc.AddField("TargetPath", request.ParameterList.FieldCollection.getItemByName2("DefaultFolder"))
                Case "getDataCardVariables"
                    Dim fileRequest As IFieldCollection = request.Children(1).ParameterList.FieldCollection
                    Dim name As String = fileRequest.getItemByName2("ModelFullName")
                    Dim variables As New CTable With {.Name = String.Format("DataCard_{0}|{1}", name.Substring(0, Math.Max(0, name.LastIndexOfAny({"\"c, "/"c}))).ToLower(), fileRequest.getItemByName2("FileExtension").ToLower())}
                    For Each row As IFieldCollection In DataCard(name)
                        Dim variable As New CFieldCollection
                        variable.AddField("VariableID", row.getItemByName2("VariableID"))
                        variables.FieldCollectionTable.Add(variable)
                        Dim attributes As New CTable With {.Name = "VariableAttributes_" & row.getItemByName2("VariableID")}
                        Dim attribute As New CFieldCollection
                        attribute.AddField("BlockName", row.getItemByName2("BlockName"))
                        attribute.AddField("AttributeName", row.getItemByName2("AttributeName"))
                        attributes.FieldCollectionTable.Add(attribute)
                        response.ParameterList.TableCollection.Add(attributes)
                    Next
                    response.ParameterList.TableCollection.Add(variables)
                Case "disconnect", "showSearchTool"
                Case Else
                    response.Children = New CXPlmDocumentCollection
                    For Each child As IXPlmDocument In If(request.Children, New CXPlmDocumentCollection)
                        Dim childAnswer As New CXPlmDocument With {.ParameterList = New CParameterList}
                        Answer(child.ParameterList.FieldCollection, childAnswer, request.ParameterList.FieldCollection.getItemByName2("Transaction"))
                        response.Children.Add(childAnswer)
                    Next
            End Select
            File.WriteAllText(stateFile, m_State.toXMLString())
            Return response
        End Function

        Private Function FindFile(modelFullName As String) As IFieldCollection
            Return Files.Cast(Of IFieldCollection)().FirstOrDefault(Function(f) String.Equals(f.getItemByName2("ModelFullName"), modelFullName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The data-card rows that apply to the file's extension.</summary>
        Private Function DataCard(modelFullName As String) As IEnumerable(Of IFieldCollection)
            Return m_State.getTable("DataCard").FieldCollectionTable.Cast(Of IFieldCollection)().Where(Function(r) r.getItemByName2("Extension") = "*" OrElse String.Equals("." & r.getItemByName2("Extension"), Path.GetExtension(modelFullName), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Reads the data-card variables of the file from the parameters of the model file.</summary>
        Private Sub ReadVariables(file As IFieldCollection, modelFullName As String)
            Dim parameters = XPlmCreoParametricConnector.CCreoParametric.ReadModelFile(modelFullName).Parameters
            For Each row As IFieldCollection In DataCard(modelFullName)
                Dim attribute As String = row.getItemByName2("AttributeName")
                file.RemoveByName(row.getItemByName2("Variable"))
                file.AddField(row.getItemByName2("Variable"), If(parameters.Find(Function(p) String.Equals(p.Key, attribute, StringComparison.OrdinalIgnoreCase)).Value, ""))
            Next
        End Sub

        ''' <summary>One more than the highest id in the field of every file, "1" for an empty vault.</summary>
        Private Function NextId(idField As String) As String
            Return (Files.Cast(Of IFieldCollection)().Select(Function(f) CInt(f.getItemByName2(idField))).DefaultIfEmpty(0).Max() + 1).ToString()
        End Function

        Private Function VersionFile(file As IFieldCollection, version As String) As String
            Return Path.Combine(m_Root, ".vault", file.getItemByName2("FileID") & "." & version)
        End Function

        Private Shared Function IsLockedByOther(file As IFieldCollection) As Boolean
            Return file.getItemByName2("mbsLockUser") <> "" AndAlso Not String.Equals(file.getItemByName2("mbsLockUser"), Environment.UserName, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub SetLock(file As IFieldCollection, locked As Boolean)
            file.getItemByName("mbsLockUser").Value = If(locked, Environment.UserName, "")
            file.getItemByName("mbsLockComputer").Value = If(locked, Net.Dns.GetHostName(), "")
            file.getItemByName("mbsLockPath").Value = If(locked, m_Root, "")
        End Sub

        ''' <summary>Answers one request child: the transaction's work on the file, then the file's row.</summary>
        Private Sub Answer(request As IFieldCollection, response As CXPlmDocument, headTransaction As String)
            Dim fc As IFieldCollection = response.ParameterList.FieldCollection
            Dim name As String = request.getItemByName2("ModelFullName")
            Dim transaction As String = request.getItemByName2("Transaction")
            ' A child that was not mapped names no transaction: it is the file of the head's one.
            If transaction = "" Then transaction = headTransaction.TrimEnd("s"c)
            ' A file added under a new name is put there first, as the vault copies it in.
            If transaction = "addFile" AndAlso request.getItemByName2("NewName") <> "" Then
                Dim target As String = Path.Combine(request.getItemByName2("TargetPath"), request.getItemByName2("NewName"))
                If Not String.Equals(target, name, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(name) Then IO.File.Copy(name, target, True)
                name = target
            End If
            Dim file As IFieldCollection = FindFile(name)
            If file Is Nothing AndAlso request.getItemByName2("FileID") <> "" Then
                file = Files.Cast(Of IFieldCollection)().FirstOrDefault(Function(f) f.getItemByName2("FileID") = request.getItemByName2("FileID"))
            End If
            Select Case transaction
                Case "addFile"
                    fc.AddField("SourceFullName", name)
                    If file Is Nothing AndAlso name.StartsWith(m_Root, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(name) Then
                        file = New CFieldCollection
                        file.AddField("FileID", NextId("FileID"))
                        Dim sameFolder As IFieldCollection = Files.Cast(Of IFieldCollection)().FirstOrDefault(Function(f) Path.GetDirectoryName(f.getItemByName2("ModelFullName")) = Path.GetDirectoryName(name))
                        file.AddField("FolderID", If(sameFolder?.getItemByName2("FolderID"), NextId("FolderID")))
                        file.AddField("ModelFullName", name)
                        file.AddField("Version", "0")
                        file.AddField("mbsLockUser", "")
                        file.AddField("mbsLockComputer", "")
                        file.AddField("mbsLockPath", "")
                        file.AddField("State", States(0))
                        SetLock(file, True)
                        ReadVariables(file, name)
                        Files.Add(file)
                    End If
                Case "checkinFile"
                    If file IsNot Nothing AndAlso Not IsLockedByOther(file) AndAlso file.getItemByName2("mbsLockUser") <> "" Then
                        Dim version As String = (CInt(file.getItemByName2("Version")) + 1).ToString()
                        IO.File.Copy(name, VersionFile(file, version), True)
                        file.getItemByName("Version").Value = version
                        SetLock(file, False)
                        ReadVariables(file, name)
                    End If
                Case "checkoutFile"
                    Dim failed As New CTable With {.Name = "Egflf_GetFailed"}
                    If file Is Nothing OrElse IsLockedByOther(file) Then
                        Dim row As New CFieldCollection
                        row.AddField("ModelFullName", name)
                        failed.FieldCollectionTable.Add(row)
                    Else
                        SetLock(file, True)
                    End If
                    response.ParameterList.TableCollection.Add(failed)
                Case "undoCheckoutFile"
                    If file IsNot Nothing AndAlso Not IsLockedByOther(file) Then
                        SetLock(file, False)
                        Dim undone As New CTable With {.Name = "Euflf_GetUndoLocked"}
                        Dim row As New CFieldCollection
                        row.AddField("ModelFullName", name)
                        undone.FieldCollectionTable.Add(row)
                        response.ParameterList.TableCollection.Add(undone)
                    End If
                Case "getFileInLocalCache", "getVersion"
                    Dim version As String = request.getItemByName2("Version")
                    If file IsNot Nothing AndAlso (version = "" OrElse version = "0") Then version = file.getItemByName2("Version")
                    Dim retrieved As New CTable With {.Name = "Egflf_GetRetrieved"}
                    If file IsNot Nothing AndAlso IO.File.Exists(VersionFile(file, version)) AndAlso
                        (Not IO.File.Exists(name) OrElse IO.File.ReadAllText(name) <> IO.File.ReadAllText(VersionFile(file, version))) Then
                        If IO.File.Exists(name) Then IO.File.SetAttributes(name, FileAttributes.Normal)
                        IO.File.Copy(VersionFile(file, version), name, True)
                        Dim row As New CFieldCollection
                        row.AddField("ModelFullName", name)
                        retrieved.FieldCollectionTable.Add(row)
                    End If
                    response.ParameterList.TableCollection.Add(retrieved)
                Case "changeState"
                    If file IsNot Nothing AndAlso file.getItemByName2("mbsLockUser") = "" Then
                        Dim index As Integer = Array.IndexOf(States, file.getItemByName2("State"))
                        file.getItemByName("State").Value = States((index + 1) Mod States.Length)
                        Dim changed As New CTable With {.Name = "ChangedStates"}
                        changed.FieldCollectionTable.Add(file.clone())
                        response.ParameterList.TableCollection.Add(changed)
                    End If
                Case "getLocalVersion"
                    fc.AddField("FileID", request.getItemByName2("FileID"))
                    fc.AddField("FolderID", request.getItemByName2("FolderID"))
                    If file IsNot Nothing Then
                        Dim latest As String = file.getItemByName2("Version")
                        Dim local As String = latest
                        If IO.File.Exists(VersionFile(file, latest)) AndAlso IO.File.Exists(name) AndAlso IO.File.ReadAllText(name) <> IO.File.ReadAllText(VersionFile(file, latest)) Then local = "-1"
                        fc.AddField("mlLocalVersion", local)
                        fc.AddField("mlLatestVersion", latest)
                    End If
                Case "showHistory"
                    If file IsNot Nothing Then
                        Dim versions = Enumerable.Range(1, CInt(file.getItemByName2("Version"))).Reverse().Select(Function(v) v.ToString())
                        Dim chosen As String = Choose("History of " & Path.GetFileName(name), versions)
                        ' A cancelled history answers no Version, not even the file's own.
                        If chosen = "" Then Return
                        fc.AddField("Version", chosen)
                    End If
                Case "showFileCard"
                    If file IsNot Nothing Then Choose("Data card of " & Path.GetFileName(name), file.Cast(Of IField)().Where(Function(f) Not FileFields.Contains(f.Name)).Select(Function(f) f.Name & " = " & f.StringValue))
                Case "getRightsForFile"
                    Dim rights As New CStructure With {.Name = "Rights"}
                    rights.FieldCollection.AddField("EdmRight_Rename", If(file IsNot Nothing AndAlso Not IsLockedByOther(file), "1", "0"))
                    response.ParameterList.StructureCollection.Add(rights)
                Case "renameFile"
                    Dim target As String = Path.Combine(Path.GetDirectoryName(name), request.getItemByName2("NewName"))
                    If file Is Nothing OrElse IsLockedByOther(file) OrElse IO.File.Exists(target) Then
                        fc.AddField("errormessage", "The file " & name & " cannot be renamed to " & target)
                    Else
                        IO.File.Move(name, target)
                        file.getItemByName("ModelFullName").Value = target
                    End If
                Case "deleteFile"
                    If file Is Nothing OrElse IsLockedByOther(file) Then
                        fc.AddField("errormessage", "The file " & name & " cannot be deleted")
                    Else
                        If IO.File.Exists(name) Then IO.File.Delete(name)
                        Dim rest As New CTable With {.Name = "Files"}
                        For Each other As IFieldCollection In Files
                            If other IsNot file Then rest.FieldCollectionTable.Add(other)
                        Next
                        Dim kept As ITableCollection = m_State.TableCollection
                        m_State.TableCollection = New CTableCollection
                        For Each table As ITable In kept
                            m_State.TableCollection.Add(If(table.Name = "Files", rest, table))
                        Next
                    End If
                Case "getWhereUsedFromFile"
                    fc.AddField("ModelFullName", name)
                    response.Children = New CXPlmDocumentCollection
                    For Each parent As IFieldCollection In Files
                        Dim parentName As String = parent.getItemByName2("ModelFullName")
                        If Not IO.File.Exists(parentName) OrElse Not XPlmCreoParametricConnector.CCreoParametric.ReadModelFile(parentName).References.Any(Function(r) String.Equals(r, name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                        Dim used As New CFieldCollection
                        used.AddField("ModelFullName", parentName)
                        used.AddField("VersionLocal", parent.getItemByName2("Version"))
                        used.AddField("VersionRef", parent.getItemByName2("Version"))
                        used.AddField("LockedByUser", parent.getItemByName2("mbsLockUser"))
                        used.AddField("LockedOnComputer", parent.getItemByName2("mbsLockComputer"))
                        used.AddField("LockedInFolder", parent.getItemByName2("mbsLockPath"))
                        response.Children.Add(New CXPlmDocument With {.ParameterList = New CParameterList With {.FieldCollection = used}})
                    Next
                Case Else
                    ' getFileDetail, getFileDetailBulk, getVariable, updateReference: the file's row
            End Select
            If file Is Nothing Then
                If fc.getItemByName("FileID") Is Nothing Then fc.AddField("FileID", "0")
            Else
                For Each field As IField In file
                    If fc.getItemByName(field.Name) Is Nothing Then fc.AddField(field.Name, field.Value)
                Next
            End If
        End Sub

        ''' <summary>A plain list dialog; the selected line, or "" when cancelled.</summary>
        Private Shared Function Choose(title As String, lines As IEnumerable(Of String)) As String
            Using form As New Form With {.Text = title, .Width = 480, .Height = 320, .StartPosition = FormStartPosition.CenterScreen}
                Dim list As New ListBox With {.Dock = DockStyle.Fill}
                list.Items.AddRange(lines.Cast(Of Object)().ToArray())
                If list.Items.Count > 0 Then list.SelectedIndex = 0
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
                form.Controls.AddRange({list, ok, cancel})
                form.AcceptButton = ok
                form.CancelButton = cancel
                If form.ShowDialog() <> DialogResult.OK OrElse list.SelectedItem Is Nothing Then Return ""
                Return list.SelectedItem.ToString()
            End Using
        End Function
    End Class

End Namespace
