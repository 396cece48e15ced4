Imports System.Xml.Linq
Imports XPlmCreoParametricConnector

''' <summary>CAD event notifications, pdmpInfo, the debug views and loading files from the vault side.</summary>
Public Class EventTests
    Inherits Host

    ''' <summary>
    ''' SetAutomate finds the single top-level Parameter named after the event and sets the Value of
    ''' its automate field. It throws if either element is missing or duplicated.
    ''' </summary>
    Private Sub SetAutomate(eventName As String, automate As String)
        EditConfig("PDMPCreoParametricTransaction.xml",
                   Sub(xml) xml.Elements("Parameter").Single(Function(e) CStr(e.Attribute("Name")) = eventName) _
                       .Descendants("Field").Single(Function(f) CStr(f.Attribute("Name")) = "automate").SetAttributeValue("Value", automate))
    End Sub

    <Fact>
    Public Sub Start_and_exit_notifications_run_their_methods_only_when_enabled()
        ' The Host has already run StartEventHandler, which writes PidFile, as the start test in
        ' StartTests shows. Exiting first removes the file, so the next assertion sees only what
        ' StartNotify does.
        Run("ExitEventHandler")
        Run("CreoParametricEvent_StartNotify")
        Assert.True(File.Exists(PidFile))
        Run("CreoParametricEvent_ExitNotify")
        Assert.False(File.Exists(PidFile))

        ' Setting the property to false disables the notification, so the file stays absent.
        SetProperty("CreoParametricEvent_StartNotify", "false")
        Run("CreoParametricEvent_StartNotify")
        Assert.False(File.Exists(PidFile))
    End Sub

    <Fact>
    Public Sub A_method_with_automate_2_runs_only_after_Yes_and_one_with_0_never()
        Run("ExitEventHandler")
        SetAutomate("CreoParametricEvent_StartNotify", "2")
        ' With automate 2, each run asks a question first. No skips the method, while Yes runs it,
        ' which is why two forms are recorded.
        Answering("No", Sub() Run("CreoParametricEvent_StartNotify"))
        Assert.False(File.Exists(PidFile))
        Answering("Yes", Sub() Run("CreoParametricEvent_StartNotify"))
        Assert.True(File.Exists(PidFile))
        Assert.Equal(2, Shown.Count)

        SetAutomate("CreoParametricEvent_ExitNotify", "0")
        ' With automate 0, ExitNotify never runs its method, so the file written after the Yes
        ' answer remains.
        Run("CreoParametricEvent_ExitNotify")
        Assert.True(File.Exists(PidFile))
    End Sub

    <Fact>
    Public Sub PdmpInfo_shows_the_about_dialog_then_runs_the_activated_debug_functions()
        Model("frame.asm", "DESCRIPTION=Frame")
        ' Opening frame.asm makes it the active model whose parameters the debug function lists
        ' after the About dialog.
        Call New CCreoParametric().Open(Path.Combine(Models, "frame.asm"))

        Answering("OK", Sub() Run("pdmpInfo"))

        Assert.Equal(2, Shown.Count)
        Assert.StartsWith("About", Shown(0))
        Assert.Contains("DESCRIPTION = Frame", Shown(1))
    End Sub

    <Fact>
    Public Sub The_debug_views_show_the_traversal_of_the_active_model()
        Model("bolt.prt", "DESCRIPTION=Bolt")
        Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt")
        Call New CCreoParametric().Open(Path.Combine(Models, "frame.asm"))

        Answering("OK", Sub()
                            Run("RootParameterListToString")
                            Run("RootParameterListToXmlString")
                            Run("RootStrucutreParameterListToString")
                            Run("RootStrucutreParameterListToXMLString")
                        End Sub)

        ' Each of the four runs opens one form. The two structure views also reach the referenced
        ' bolt.prt, while the root views show only frame.asm.
        Assert.Equal(4, Shown.Count)
        Assert.Contains("DESCRIPTION = Frame", Shown(0))
        Assert.Contains("<Field Name=""DESCRIPTION"" Value=""Frame"" />", Shown(1))
        Assert.Contains("bolt.prt", Shown(2))
        Assert.Contains("Value=""Bolt""", Shown(3))
    End Sub

    <Fact>
    Public Sub LoadFromPDMP_opens_every_row_and_reports_a_missing_file()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        ' The missing file comes first, so the bolt row is opened only if the loop keeps going
        ' after a failure.
        Dim rows As New CTable With {.Name = "EdmCmdDataCollection"}
        For Each name As String In {Path.Combine(Models, "missing.prt"), bolt}
            Dim row As New CFieldCollection
            row.AddField("ModelFullName", name)
            rows.FieldCollectionTable.Add(row)
        Next
        Dim pInput As CXPlmDocument = Input()
        pInput.ParameterList.FieldCollection.AddField("EdmCmdDataCollection", rows)
        ' Setting 0 turns the error for the missing file into a message box that Shown records.
        MGlobal.errorHandlerType = 0

        Answering("OK", Sub() Run("loadFromPDMP", pInput))

        ' Because each entry is the title followed by ": ", this checks that the box title is
        ' exactly message PDMP0023.
        Assert.StartsWith(New XPlmComConnector.CXPlmComApplication().GetMessage("PDMP0023") & ": ", Shown.Single())
        Assert.Equal({bolt}, New CCreoParametric().GetOpenDocuments("").Cast(Of IField)().Select(Function(f) f.StringValue))
    End Sub
End Class
