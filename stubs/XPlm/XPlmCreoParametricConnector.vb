' Plain stand-in for the CAD system (Creo Parametric) behind the host library
' XPlmCreoParametricConnector; the CAD itself is not rebuilt. One CAD session is shared by every
' instance in the process. A model is a text file on disk; each line is either
'   param NAME=VALUE    a model parameter
'   ref PATH            a referenced model (child), PATH relative to the model's folder
' Open/Load read a model into the session, Save writes the session's model as the numbered copy
' NAME.EXT.N (the CAD's own versioning), never over the model itself. The CAD's reload helper
' (stubs/tools/start-async) asks for a model to be read again through $TMPDIR/<session>.reload.
Imports System.IO
Imports XPlmComDataTypes

Namespace XPlmCreoParametricConnector

    Public Interface ICreoParametric
        Sub ActivateWindow(modelFullName As String)
        Function TraverseModel(modelFullName As String, options As CTraverseOptions) As IXPlmDocument
        Function GetDocument(modelFullName As String, options As CTraverseOptions) As IXPlmDocument
        Function GetOpenDocuments(filter As String) As IFieldCollection
        Sub [Erase](modelFullName As String, options As CFieldCollection)
        Function SaveAsViewFile(modelFullName As String, targetFormat As String, options As IFieldCollection) As IXPlmDocumentCollection
    End Interface

    Public Class CCreoParametric
        Implements ICreoParametric

        ''' <summary>A model held in the session.</summary>
        Public Class Model
            Public FullName As String
            Public Parameters As New List(Of KeyValuePair(Of String, String))
            Public References As New List(Of String)
            Public Displayed As Boolean
            Public Modified As Boolean
            Public LastVersionFile As String = ""
        End Class

        ' --- the one CAD session of the process ---
        Public Shared ReadOnly Models As New List(Of Model)
        Public Shared ActiveModel As String = ""
        Public Shared ReadOnly SelectedModels As New List(Of String)
        Public Shared WorkingDirectory As String = ""
        Public Shared LastBrowserUrl As String = ""
        ''' <summary>Models renamed in the session: a model read later finds them under the new name.</summary>
        Public Shared ReadOnly Renamed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function Find(modelFullName As String) As Model
            ReloadRequested()
            Return Models.Find(Function(m) String.Equals(m.FullName, modelFullName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Carries out the reloads that the CAD's reload helper asked for (pairs of lines: the model
        ''' to read again from disk, the model to erase).
        ''' </summary>
        Private Shared Sub ReloadRequested()
            Dim requests As String = Path.Combine(Path.GetTempPath(), New CCreoParametric().GetProEngineerConnectId() & ".reload")
            If Not File.Exists(requests) Then Exit Sub
            Dim lines As String() = File.ReadAllLines(requests)
            File.Delete(requests)
            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim toLoad As String = lines(i)
                Dim toErase As String = lines(i + 1)
                Dim loaded As Model = Models.Find(Function(m) String.Equals(m.FullName, toLoad, StringComparison.OrdinalIgnoreCase))
                Models.RemoveAll(Function(m) m Is loaded OrElse (Not m.Displayed AndAlso String.Equals(m.FullName, toErase, StringComparison.OrdinalIgnoreCase)))
                If loaded IsNot Nothing Then Retrieve(toLoad).Displayed = loaded.Displayed
            Next
        End Sub

        ''' <summary>The model from the session, read from its file when it is not there yet.</summary>
        Private Shared Function Retrieve(modelFullName As String) As Model
            Dim model As Model = Find(modelFullName)
            If model IsNot Nothing Then Return model
            If Not File.Exists(modelFullName) Then Throw New FileNotFoundException("Model not found: " & modelFullName)
            model = ReadModelFile(modelFullName)
            model.References = model.References.ConvertAll(Function(r) If(Renamed.ContainsKey(r), Renamed(r), r))
            Models.Add(model)
            Return model
        End Function

        ''' <summary>Reads a model file: its parameters and its references as full paths.</summary>
        Public Shared Function ReadModelFile(modelFullName As String) As Model
            Dim model As New Model With {.FullName = modelFullName}
            For Each line As String In File.ReadAllLines(modelFullName)
                If line.StartsWith("param ") AndAlso line.Contains("=") Then
                    Dim text As String = line.Substring(6)
                    model.Parameters.Add(New KeyValuePair(Of String, String)(text.Substring(0, text.IndexOf("="c)).Trim(), text.Substring(text.IndexOf("="c) + 1).Trim()))
                ElseIf line.StartsWith("ref ") Then
                    model.References.Add(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(modelFullName), line.Substring(4).Trim())))
                End If
            Next
            Return model
        End Function

        Public Function GetActiveDocument() As String
            Return ActiveModel
        End Function

        Public Function GetSelectedComponents() As IXPlmDocumentCollection
            Dim result As New CXPlmDocumentCollection
            For Each name As String In SelectedModels
                result.Add(GetDocument(name, Nothing))
            Next
            Return result
        End Function

        Public Sub Open(modelFullName As String)
            Retrieve(modelFullName).Displayed = True
            ActiveModel = Find(modelFullName).FullName
        End Sub

        Public Sub Load(modelFullName As String, [option] As SixplmCadSilentOption_eXPL_CAD_OPTION_LOAD_LATEST_ASSUMING_SILENTLOAD)
            Retrieve(modelFullName)
        End Sub

        ''' <summary>1 on success, 0 when the model cannot be read.</summary>
        Public Function LoadViewOnly(modelFullName As String) As Integer
            Try
                Retrieve(modelFullName)
                Return 1
            Catch ex As IOException
                Return 0
            End Try
        End Function

        Public Sub Close(modelFullName As String)
            Dim model As Model = Find(modelFullName)
            If model Is Nothing Then Throw New ArgumentException("Model is not in session: " & modelFullName)
            model.Displayed = False
            If String.Equals(ActiveModel, model.FullName, StringComparison.OrdinalIgnoreCase) Then ActiveModel = ""
        End Sub

        Public Sub [Erase](modelFullName As String, options As CFieldCollection) Implements ICreoParametric.Erase
            Dim model As Model = Find(modelFullName)
            If model Is Nothing Then Throw New ArgumentException("Model is not in session: " & modelFullName)
            If model.Displayed Then Throw New InvalidOperationException("A displayed model cannot be erased: " & modelFullName)
            Models.Remove(model)
            SelectedModels.RemoveAll(Function(s) String.Equals(s, model.FullName, StringComparison.OrdinalIgnoreCase))
            If options IsNot Nothing AndAlso options.getItemByName2("EraseAll") = "1" Then
                For Each child As String In model.References
                    Dim childModel As Model = Find(child)
                    If childModel IsNot Nothing AndAlso Not childModel.Displayed Then [Erase](child, options)
                Next
            End If
        End Sub

        Public Sub EraseNotDisplayed()
            Models.RemoveAll(Function(m) Not m.Displayed)
        End Sub

        Public Function GetOpenDocuments(filter As String) As IFieldCollection Implements ICreoParametric.GetOpenDocuments
            Dim result As New CFieldCollection
            For Each model As Model In Models
                result.AddField("ModelFullName", model.FullName)
            Next
            Return result
        End Function

        Public Sub ActivateWindow(modelFullName As String) Implements ICreoParametric.ActivateWindow
            If modelFullName <> "" Then Open(modelFullName)
        End Sub

        ''' <summary>The model's fields; with a filter CustomPropertiesFilter, those parameters too.</summary>
        Public Function GetDocument(modelFullName As String, options As CTraverseOptions) As IXPlmDocument Implements ICreoParametric.GetDocument
            ' With the filter AddMissingFileAsPhantomDocument a missing file gives a document from its name alone.
            Dim phantom As Boolean = options IsNot Nothing AndAlso options.Filter IsNot Nothing AndAlso options.Filter.getItemByName2("AddMissingFileAsPhantomDocument") = "true" AndAlso Find(modelFullName) Is Nothing AndAlso Not File.Exists(modelFullName)
            Dim model As Model = If(phantom, New Model With {.FullName = modelFullName}, Retrieve(modelFullName))
            Dim fc As New CFieldCollection
            Dim folder As String = modelFullName.Substring(0, modelFullName.LastIndexOfAny({"\"c, "/"c}) + 1)
            Dim fileName As String = modelFullName.Substring(folder.Length)
            Dim extension As String = If(fileName.Contains("."), fileName.Substring(fileName.LastIndexOf("."c) + 1), "")
            Dim baseName As String = If(fileName.Contains("."), fileName.Substring(0, fileName.LastIndexOf("."c)), fileName)
            fc.AddField("ModelFullName", model.FullName)
            fc.AddField("ModelName", fileName)
            fc.AddField("ModelName2", baseName)
            fc.AddField("ModelPath", folder)
            fc.AddField("ModelType2", extension.ToLower())
            fc.AddField("ModelExtension", extension.ToLower())
            fc.AddField("ModelType", If(extension.ToLower() = "asm", "ASSEMBLY", If(extension.ToLower() = "drw", "DRAWING", "PART")))
            fc.AddField("ModelMember", "0")
            fc.AddField("ModelMemberName", "")
            fc.AddField("ModelGenericName", "")
            fc.AddField("ModelQuantity", "1")
            fc.AddField("ModelModifiedCAD", If(model.Modified, "1", "0"))
            fc.AddField("ModelFullNameVersion", model.LastVersionFile)
            If options IsNot Nothing AndAlso options.Filter IsNot Nothing Then
                For Each name As String In options.Filter.getItemByName2("CustomPropertiesFilter").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    fc.AddField(name, GetParameter(model, name))
                Next
            End If
            Return New CXPlmDocument With {.ParameterList = New CParameterList With {.FieldCollection = fc}}
        End Function

        Public Function TraverseModel(modelFullName As String, options As CTraverseOptions) As IXPlmDocument Implements ICreoParametric.TraverseModel
            Return Traverse(modelFullName, options, 1)
        End Function

        Public Function TraverseGeneric(modelFullName As String, options As CTraverseOptions) As IXPlmDocument
            Return Traverse(modelFullName, options, 1)
        End Function

        Private Function Traverse(modelFullName As String, options As CTraverseOptions, level As Integer) As IXPlmDocument
            Dim doc As IXPlmDocument = GetDocument(modelFullName, options)
            doc.ParameterList.FieldCollection.AddField("ModelLevel", level.ToString())
            Dim model As Model = Find(modelFullName)
            Dim references As List(Of String) = If(model Is Nothing, New List(Of String), model.References)
            If references.Count > 0 Then
                doc.Children = New CXPlmDocumentCollection
                For Each child As String In references
                    doc.Children.Add(Traverse(child, options, level + 1))
                Next
            End If
            Return doc
        End Function

        ''' <summary>Writes the session's model as the next numbered copy NAME.EXT.N.</summary>
        Public Sub Save(modelFullName As String)
            Dim model As Model = Retrieve(modelFullName)
            Dim number As Integer = 1
            While File.Exists(model.FullName & "." & number)
                number += 1
            End While
            Dim lines As New List(Of String)
            For Each p As KeyValuePair(Of String, String) In model.Parameters
                lines.Add("param " & p.Key & "=" & p.Value)
            Next
            For Each child As String In model.References
                lines.Add("ref " & child)
            Next
            File.WriteAllLines(model.FullName & "." & number, lines)
            model.LastVersionFile = model.FullName & "." & number
            model.Modified = False
        End Sub

        Public Sub Rename(fromFullName As String, toFullName As String, flag As Boolean)
            Dim model As Model = Retrieve(fromFullName)
            If File.Exists(fromFullName) AndAlso Not File.Exists(toFullName) Then File.Move(fromFullName, toFullName)
            For Each other As Model In Models
                other.References = other.References.ConvertAll(Function(r) If(String.Equals(r, model.FullName, StringComparison.OrdinalIgnoreCase), toFullName, r))
            Next
            If String.Equals(ActiveModel, model.FullName, StringComparison.OrdinalIgnoreCase) Then ActiveModel = toFullName
            Renamed(model.FullName) = toFullName
            model.FullName = toFullName
        End Sub

        Private Shared Function GetParameter(model As Model, name As String) As String
            Return model.Parameters.Find(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Value
        End Function

        Public Sub SetProperty(modelFullName As String, attributeName As String, value As String, [option] As Integer)
            Dim model As Model = Retrieve(modelFullName)
            Dim index As Integer = model.Parameters.FindIndex(Function(p) String.Equals(p.Key, attributeName, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then
                model.Parameters.Add(New KeyValuePair(Of String, String)(attributeName, value))
            Else
                model.Parameters(index) = New KeyValuePair(Of String, String)(model.Parameters(index).Key, value)
            End If
            model.Modified = True
        End Sub

        Public Sub SetProperties(modelFullName As String, properties As IStructureCollection)
            For Each s As IStructure In properties
                For Each f As IField In s.FieldCollection
                    SetProperty(modelFullName, f.Name, f.StringValue, 0)
                Next
            Next
        End Sub

        ''' <summary>Fills the value of each requested field from the model's parameters, in place.</summary>
        Public Sub GetProperties(modelFullName As String, request As IStructureCollection)
            Dim model As Model = Retrieve(modelFullName)
            For Each s As IStructure In request
                For Each f As IField In s.FieldCollection
                    f.Value = If(GetParameter(model, f.Name), "")
                Next
            Next
        End Sub

        Public Function GetWorkingDirectory() As String
            Return WorkingDirectory
        End Function

        Public Sub SetWorkingDirectory(path As String)
            If Not Directory.Exists(path) Then Throw New DirectoryNotFoundException(path)
            WorkingDirectory = path
        End Sub

        Public Function GetProEngineerConnectId() As String
            Return "creo-session-" & Process.GetCurrentProcess().Id
        End Function

        ''' <summary>The values of a config.pro option ("NAME VALUE" lines in the working directory).</summary>
        Public Function GetConfigOption(optionName As String) As IStructure
            Dim result As New CStructure With {.Name = optionName}
            Dim configFile As String = Path.Combine(WorkingDirectory, "config.pro")
            Dim count As Integer = 0
            If File.Exists(configFile) Then
                For Each line As String In File.ReadAllLines(configFile)
                    Dim parts As String() = line.Trim().Split({" "c}, 2)
                    If parts.Length = 2 AndAlso String.Equals(parts(0), optionName, StringComparison.OrdinalIgnoreCase) Then
                        result.FieldCollection.AddField("Value" & count, parts(1).Trim())
                        count += 1
                    End If
                Next
            End If
            result.FieldCollection.Attributes = New CFieldCollection
            result.FieldCollection.Attributes.AddField("ValueCount", count - 1)
            Return result
        End Function

        ''' <summary>The stand-in has no browser window: it keeps the address it was asked to show.</summary>
        Public Sub ShowURLInInternalBrowser(url As String)
            LastBrowserUrl = url
        End Sub

        ''' <summary>Writes NAME.TARGETFORMAT beside the model with the model's parameters as its text.</summary>
        Public Function SaveAsViewFile(modelFullName As String, targetFormat As String, options As IFieldCollection) As IXPlmDocumentCollection Implements ICreoParametric.SaveAsViewFile
            Dim model As Model = Retrieve(modelFullName)
            Dim target As String = Path.ChangeExtension(model.FullName, targetFormat.ToLower())
            File.WriteAllLines(target, model.Parameters.ConvertAll(Function(p) p.Key & "=" & p.Value))
            Dim result As New CXPlmDocumentCollection
            Dim fc As New CFieldCollection
            fc.AddField("ModelFullName", target)
            result.Add(New CXPlmDocument With {.ParameterList = New CParameterList With {.FieldCollection = fc}})
            Return result
        End Function
    End Class

End Namespace
