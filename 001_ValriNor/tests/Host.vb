Imports System.Windows.Forms
Imports System.Xml.Linq
Imports XPlmCreoParametricConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the XPLM host for the tests: a copy of the shipped configuration as XPlmRootDir, a
''' folder for models, an empty CAD session and the script engine created as the host does.
''' </summary>
Public MustInherit Class Host
    Implements IDisposable

    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "valrinor-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The vault (PDMPVaultDir); the add-in keeps its vault views for the whole process.</summary>
    Protected Shared ReadOnly VaultDir As String = Path.Combine(Path.GetTempPath(), "valrinor-tests-vault")
    Protected ReadOnly Models As String = Path.Combine(VaultDir, "proj")
    Protected ReadOnly Engine As Object
    Protected Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
    Protected Shared ReadOnly PidFile As String = Path.Combine(Path.GetTempPath(), "valrinor-tests-connect.pid")
    Protected Shared ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "valrinor-tests.log")
    ''' <summary>Text of every form a test answered, in order.</summary>
    Protected ReadOnly Shown As New List(Of String)

    Shared Sub New()
        File.Delete(LogFile)
    End Sub

    Protected Sub New()
        If Directory.Exists(VaultDir) Then Directory.Delete(VaultDir, True)
        Directory.CreateDirectory(Models)
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("PDMPVaultDir", VaultDir)
        Dim config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "config")
        For Each file As String In Directory.GetFiles(config)
            IO.File.Copy(file, Path.Combine(Root, Path.GetFileName(file)))
        Next
        Environment.SetEnvironmentVariable("XPlmRootDir", Root)
        ' The add-in reads these once per process, at its first start.
        SetProperty("CreoParametricPDMPConnectionIdPIDFile", PidFile)
        SetProperty("PDMPErrorSilent", "1")
        SetProperty("EnablePDMPLogging", "True")
        SetProperty("PDMPLogLevel", "1")
        SetProperty("PDMPLogFile", LogFile)
        CCreoParametric.Models.Clear()
        CCreoParametric.SelectedModels.Clear()
        CCreoParametric.Renamed.Clear()
        CCreoParametric.ActiveModel = ""
        MGlobal.errorMessage = ""
        ' The global service keeps its fields for the whole process.
        Dim service As New XPlmComService.CGlobalService With {.FieldCollection = Nothing, .Properties = Nothing}
        MGlobal.errorHandlerType = 1
        ' The CAD installation names its reload helper in the registry; the helper is the stand-in.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Tellenix Systemes SolidWorks Corp\mcp").SetValue("VERSION", "9")
        Dim helper As String = Path.Combine(Root, "start_9-async.bat")
        File.Copy(Path.Combine(Stubs, "tools", "start-async"), helper)
        Process.Start("chmod", "+x " & helper).WaitForExit()
        Engine = XPlmComConnector.CXPlmUtilities.CreateScriptEngine("ValriNor.CScriptEngine")
        Run("StartEventHandler")
    End Sub

    ''' <summary>Changes the configuration file of the run in place.</summary>
    Protected Sub EditConfig(fileName As String, edit As Action(Of XElement))
        Dim file As String = Path.Combine(Root, fileName)
        Dim xml As XElement = XElement.Load(file)
        edit(xml)
        xml.Save(file)
    End Sub

    Protected Sub SetProperty(key As String, value As String)
        Dim file As String = Path.Combine(Root, "properties.xml")
        Dim xml As XElement = XElement.Load(file)
        Dim field As XElement = xml.Elements("Field").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = key)
        If field Is Nothing Then
            field = New XElement("Field", New XAttribute("Name", key))
            xml.Add(field)
        End If
        field.SetAttributeValue("Value", value)
        xml.Save(file)
    End Sub

    ''' <summary>A model file in the models folder: parameters as NAME=VALUE, references as file names.</summary>
    Protected Function Model(name As String, ParamArray lines As String()) As String
        Dim fullName As String = Path.Combine(Models, name)
        IO.File.WriteAllLines(fullName, lines.Select(Function(l) If(l.Contains("="), "param " & l, "ref " & l)))
        Return fullName
    End Function

    ''' <summary>The value of a model parameter in the CAD session.</summary>
    Protected Shared Function Parameter(modelFullName As String, name As String) As String
        Dim options As New CTraverseOptions With {.Filter = New CFieldCollection}
        options.Filter.AddField("CustomPropertiesFilter", name)
        Return New XPlmCreoParametricConnector.CCreoParametric().GetDocument(modelFullName, options).ParameterList.FieldCollection.getItemByName2(name)
    End Function

    Protected Shared Function Input(ParamArray fields As String()) As CXPlmDocument
        Dim doc As New CXPlmDocument With {.ParameterList = New CParameterList}
        For Each f As String In fields
            doc.ParameterList.FieldCollection.AddField(f.Substring(0, f.IndexOf("="c)), f.Substring(f.IndexOf("="c) + 1))
        Next
        Return doc
    End Function

    ''' <summary>Calls the entry point by name as the host does and returns pOutput.</summary>
    Protected Function Run(method As String, Optional pInput As CXPlmDocument = Nothing) As CXPlmDocument
        Dim pOutput As New CXPlmDocument
        CallByName(Engine, method, CallType.Method, If(pInput, New CXPlmDocument), pOutput)
        Return pOutput
    End Function

    ''' <summary>The list published on the global service.</summary>
    Protected Shared Function Published() As IParameterList
        Return New XPlmComService.CGlobalService().ParameterList
    End Function

    ''' <summary>
    ''' While action runs, each modal form that opens is recorded in Shown and answered by
    ''' clicking its button with the given text (or closed when there is none).
    ''' </summary>
    Protected Sub Answering(buttonText As String, action As Action)
        Answering(Sub(form)
                      Dim button As Button = AllControls(form).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = buttonText)
                      If button IsNot Nothing Then button.PerformClick() Else form.Close()
                  End Sub, action)
    End Sub

    ''' <summary>While action runs, each modal form that opens is recorded in Shown and handed to answer.</summary>
    Protected Sub Answering(answer As Action(Of Form), action As Action)
        Dim timer As New Timer With {.Interval = 50}
        Dim answered As New HashSet(Of Form)
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If Not form.Visible OrElse Not answered.Add(form) Then Continue For
                                       Shown.Add(form.Text & ": " & String.Join(" | ", AllControls(form).Select(Function(c) c.Text)))
                                       answer(form)
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
    End Sub

    Protected Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)).Concat(If(TypeOf c Is TreeView, AllNodes(DirectCast(c, TreeView).Nodes), {})).Concat(If(TypeOf c Is ListBox, DirectCast(c, ListBox).Items.Cast(Of Object)().Select(Function(i) New Label With {.Text = i.ToString()}), {})))
    End Function

    Private Shared Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of Control)
        Return nodes.Cast(Of TreeNode)().SelectMany(Function(n) {New Label With {.Text = n.Text}}.Concat(AllNodes(n.Nodes)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("ExitEventHandler")
        Environment.SetEnvironmentVariable("XPlmRootDir", Nothing)
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
