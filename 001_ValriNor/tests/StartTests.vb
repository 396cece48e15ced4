Imports XPlmCreoParametricConnector

''' <summary>The add-in's start and exit, XPLMTest and error reporting.</summary>
Public Class StartTests
    Inherits Host

    <Fact>
    Public Sub XPLMTest_returns_the_traversal_of_the_assembly_and_erases_it()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        Dim frame As String = Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt")

        Run("XPLMTest", Input("ModelFullName=" & frame))

        Dim result As IParameterList = Published()
        ' XPLMTest publishes its result on the global service rather than in pOutput.
        ' ResultDocument holds the traversal document itself.
        Assert.Equal("Ready", result.FieldCollection.getItemByName2("STATUS"))
        Dim traversal As IXPlmDocument = CType(result.FieldCollection.getItemByName("ResultDocument").Value, IXPlmDocument).Children(1)
        Assert.Equal(frame, traversal.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal(bolt, traversal.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal("Bolt", traversal.Children(1).ParameterList.FieldCollection.getItemByName2("DESCRIPTION"))
        ' No document is left open afterwards, because the traversed models are erased from the
        ' session.
        Assert.Equal(0, New CCreoParametric().GetOpenDocuments("").Count)
    End Sub

    <Fact>
    Public Sub XPLMTest_without_a_model_reports_the_error_silently()
        Run("XPLMTest", Input("ModelFullName="))

        Dim result As IParameterList = Published()
        Assert.Equal("Error", result.FieldCollection.getItemByName2("STATUS"))
        Assert.Equal("No ModelFullName as input parameter set", result.FieldCollection.getItemByName2("ERRORDESCRIPTION"))
        ' LogFile is deleted only once per process, so it may hold lines from earlier tests.
        ' Contains tolerates those lines.
        Assert.Contains("System.Exception: No ModelFullName as input parameter set", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub Start_writes_the_connect_id_and_the_working_directory_and_exit_removes_it()
        ' xPlmWork is set only around the restart, and the Finally block clears it so later tests
        ' start without it.
        Environment.SetEnvironmentVariable("xPlmWork", Models)
        Try
            Run("ExitEventHandler")
            Run("StartEventHandler")
        Finally
            Environment.SetEnvironmentVariable("xPlmWork", Nothing)
        End Try
        Dim cad As New CCreoParametric
        Assert.Equal(cad.GetProEngineerConnectId(), File.ReadAllText(PidFile))
        ' The working directory set at start equals the value that xPlmWork had.
        Assert.Equal(Models, cad.GetWorkingDirectory())

        Run("ExitEventHandler")

        Assert.False(File.Exists(PidFile))
    End Sub

    <Fact>
    Public Sub Errors_show_the_message_box_unless_silent()
        MGlobal.errorHandlerType = 0
        ' With type 0, the error opens a box titled with message PROE0020, and errorMessage stays
        ' empty.
        Answering("OK", Sub() MUtilities.errorhandler(New Exception("disk full")))
        Assert.StartsWith(New XPlmComConnector.CXPlmComApplication().GetMessage("PROE0020"), Shown.Single())
        Assert.Equal("", MGlobal.errorMessage)

        MGlobal.errorHandlerType = 1
        ' With type 1, the message text is stored in errorMessage. Shown still holds only the
        ' earlier box.
        MUtilities.errorhandler(New Exception("disk full"))
        Assert.Equal("disk full", MGlobal.errorMessage)
        Assert.Single(Shown)
    End Sub
End Class
