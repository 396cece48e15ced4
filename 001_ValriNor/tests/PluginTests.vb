Imports XPlmCreoParametricConnector

''' <summary>The file-format plug-in jobs that the PDM side hands to the CAD side through the global service.</summary>
Public Class PluginTests
    Inherits Host

    <Fact>
    Public Sub Convert_writes_each_file_in_the_target_format_and_reports_the_failing_one()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        Dim missing As String = Path.Combine(Models, "missing.prt")
        ' Convert gets ParameterList arguments directly. The rows go into TableCollection, and
        ' TargetFormat names the format to write.
        Dim rows As New CTable With {.Name = "EdmCmdDataCollection"}
        For Each name As String In {missing, bolt}
            Dim row As New CFieldCollection
            row.AddField("ModelFullName", name)
            rows.FieldCollectionTable.Add(row)
        Next
        Dim pInput As IParameterList = New CParameterList
        pInput.FieldCollection.AddField("TargetFormat", "PDF")
        pInput.TableCollection.Add(rows)
        Dim pOutput As IParameterList = New CParameterList

        Dim result As Object = CallByName(Engine, "convert", CallType.Method, pInput, pOutput)

        ' The result is False because one of the two rows failed.
        Assert.False(CBool(result))
        ' ErrorMessage names the failing path followed by ": " and does not mention the file that
        ' converted.
        Assert.StartsWith(missing & ": ", pOutput.FieldCollection.getItemByName2("ErrorMessage"))
        Assert.DoesNotContain(bolt, pOutput.FieldCollection.getItemByName2("ErrorMessage"))
        ' The output is written next to the source with the extension replaced. Trim drops the
        ' trailing line break.
        Assert.Equal("DESCRIPTION=Bolt", File.ReadAllText(Path.Combine(Models, "bolt.pdf")).Trim())
    End Sub

    <Fact>
    Public Sub AttribGet_returns_the_data_card_attributes_of_the_model_and_AttribSet_writes_them()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt", "PART_NUMBER=B-1")
        Call New CCreoParametric().Open(bolt)
        ' Checking the file in gives it a data card that AttribGet can read.
        Run("pdmpCheckin")

        ' Children is indexed from 1. The RefGetAll test shows this, where references bolt and
        ' missing come back as Children(1) and Children(2).
        Dim attributes As IFieldCollection = Run("AttribGet", Input("ModelFullName=" & bolt)).Children(1).ParameterList.getStructure("CustomProperties").FieldCollection
        Assert.Equal("Bolt", attributes.getItemByName2("DESCRIPTION"))
        Assert.Equal("B-1", attributes.getItemByName2("PART_NUMBER"))

        Dim change As CXPlmDocument = Input("ModelFullName=" & bolt)
        ' AttribSet takes a CustomProperties structure that names the attribute in mbsAttribName
        ' and the new value in moValue.
        Dim setData As New CStructure With {.Name = "CustomProperties"}
        setData.FieldCollection.AddField("mbsAttribName", "DESCRIPTION")
        setData.FieldCollection.AddField("moValue", "Bolt M8")
        change.ParameterList.StructureCollection.Add(setData)
        Run("AttribSet", change)

        ' The new value is read back from the model in the CAD session, not from the vault.
        Assert.Equal("Bolt M8", Parameter(bolt, "DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub RefGetAll_returns_the_references_of_the_assembly_a_missing_one_too()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        ' A reference to a file that does not exist is still listed. Its path is resolved against
        ' the assembly's folder.
        Dim frame As String = Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt", "missing.prt")

        Dim root As IXPlmDocument = Run("RefGetAll", Input("ModelFullName=" & frame)).Children(1)

        Assert.Equal(frame, root.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal(bolt, root.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal(Path.Combine(Models, "missing.prt"), root.Children(2).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub Configuration_queries_report_the_generic_and_the_references_of_the_model()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        Dim frame As String = Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt")
        ' The property Always makes the generic configuration appear in the answer.
        SetProperty("CreoParametricPDMPDisplayGenericTabInDataCard", "Always")

        Dim names As IStructure = Run("GetConfigurations", Input("ModelFullName=" & frame)).ParameterList.getStructure("ModelConfigurationNames")
        Assert.Equal("generic", names.FieldCollection.getItemByName2("generic"))
        ' The count of 1 shows that generic is the only configuration reported.
        Assert.Equal(1, names.FieldCollection.Count)

        Dim active As IXPlmDocument = Run("GetActiveConfiguration", Input("ModelFullName=" & frame))
        Assert.Equal("generic", active.ParameterList.FieldCollection.getItemByName2("ModelActiveConfiguration"))

        Dim info As IXPlmDocument = Run("GetRefConfigInfo", Input("ModelFullName=" & frame)).Children(1)
        Assert.Equal(frame, info.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
        Assert.Equal(bolt, info.Children(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub RefSetPath_points_the_assembly_at_the_file_renamed_in_the_vault()
        Dim frame As String = Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt")
        ' bolt.prt is never written, so the assembly refers to a file that exists only as a name.
        Dim nut As String = Model("nut.prt", "DESCRIPTION=Bolt")
        Dim change As CXPlmDocument = Input("ModelFullName=" & frame)
        change.Children = New CXPlmDocumentCollection
        ' Each child maps an old reference path in mpbRefId to its new path in mbsPath.
        change.Children.Add(Input("mpbRefId=" & Path.Combine(Models, "bolt.prt"), "mbsPath=" & nut))

        Run("RefSetPath", change)

        Assert.Contains("ref " & nut, File.ReadAllText(frame))
        Assert.False(File.Exists(Path.Combine(Models, "bolt.prt")))
    End Sub

    <Fact>
    Public Sub CallBackNotify_runs_nothing_without_a_method_and_reports_an_unknown_one()
        Run("ProeEvent_CallBackNotify", Input("CALLBACKINPUTMETHOD="))
        ' The Host resets errorMessage, and errorHandlerType 1 stores errors there without a
        ' message box. An empty message means nothing ran and nothing failed.
        Assert.Equal("", MGlobal.errorMessage)

        Run("ProeEvent_CallBackNotify", Input("CALLBACKINPUTMETHOD=NoSuchMethod"))
        Assert.Contains("NoSuchMethod", MGlobal.errorMessage)
    End Sub
End Class
