Imports System.Windows.Forms
Imports System.Xml.Linq
Imports XPlmCreoParametricConnector

''' <summary>The vault jobs on the active model: connect, check in, check out, undo, versions, state.</summary>
Public Class VaultTests
    Inherits Host

    ''' <summary>
    ''' The CAD connector object through which the tests open models, set and read the working
    ''' directory and change model parameters.
    ''' </summary>
    Private ReadOnly Cad As New CCreoParametric

    ''' <summary>The vault's record of the file: its fields by name.</summary>
    Private Function Record(modelFullName As String) As Dictionary(Of String, String)
        ' The state file is loaded again on every call, so each lookup sees what the vault wrote
        ' after the last command; if the file does not exist, XElement.Load throws.
        Dim state As XElement = XElement.Load(Path.Combine(VaultDir, ".vault", "state.xml"))
        ' A row matches only when its ModelFullName field equals the given path exactly, case
        ' included, so callers must pass the path in the same form the vault stored it.
        Dim row As XElement = state.Descendants("Row").FirstOrDefault(Function(r) r.Elements("Field").Any(Function(f) CStr(f.Attribute("Name")) = "ModelFullName" AndAlso CStr(f.Attribute("Value")) = modelFullName))
        ' Callers that index the result straight away, such as Record(frame)("Version"), throw
        ' here instead of failing an assertion.
        If row Is Nothing Then Return Nothing
        ' ToDictionary throws if a row holds two fields with the same Name.
        Return row.Elements("Field").ToDictionary(Function(f) CStr(f.Attribute("Name")), Function(f) CStr(f.Attribute("Value")))
    End Function

    ''' <summary>
    ''' Sets up the assembly frame.asm with bolt.prt as its component, makes it the active model and
    ''' checks it in. Several tests start from this state, and it returns the frame's full path.
    ''' </summary>
    Private Function CheckedInFrame() As String
        Model("bolt.prt", "DESCRIPTION=Bolt")
        Dim frame As String = Model("frame.asm", "DESCRIPTION=Frame", "bolt.prt")
        Cad.Open(frame)
        Run("pdmpCheckin")
        Return frame
    End Function

    <Fact>
    Public Sub Connect_moves_the_working_directory_into_the_vault_and_disconnect_ends_the_session()
        ' The test disconnects first so that connect starts from no session. It then sets the
        ' working directory to Root, outside the vault, so the move into VaultDir can be observed.
        Run("disconnect")
        Cad.SetWorkingDirectory(Root)
        Run("connect")
        Assert.Equal(VaultDir, Cad.GetWorkingDirectory())
        Assert.Equal(VaultDir, MGlobal.LocalVaultDir)
        Run("disconnect")
        ' After disconnect the session globals hold empty strings, not Nothing.
        Assert.Equal("", MGlobal.LocalVaultDir)
        Assert.Equal("", MGlobal.CurrentUser)
    End Sub

    <Fact>
    Public Sub Checkin_adds_the_new_files_and_checks_in_the_active_model()
        Dim frame As String = CheckedInFrame()

        Dim frameRecord As Dictionary(Of String, String) = Record(frame)
        ' The first check-in gives version 1 and clears the lock.
        Assert.Equal("1", frameRecord("Version"))
        Assert.Equal("", frameRecord("mbsLockUser"))
        ' The checked-in copy is kept under .vault as FileID.Version, for example "7.1" for file 7
        ' at version 1.
        Assert.True(File.Exists(Path.Combine(VaultDir, ".vault", frameRecord("FileID") & ".1")))
        Assert.NotNull(Record(Path.Combine(Models, "bolt.prt")))
        ' Only the two models may be left in the model folder after check-in.
        Assert.Equal({"bolt.prt", "frame.asm"}, Directory.GetFiles(Models).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub A_model_outside_the_vault_is_not_checked_in()
        Directory.CreateDirectory(Path.Combine(Root, "outside"))
        Dim outside As String = Path.Combine(Root, "outside", "part.prt")
        File.WriteAllText(outside, "param DESCRIPTION=Outside")
        Cad.Open(outside)

        Run("pdmpCheckin")

        ' With AndAlso, Record is called only when state.xml exists, because Record would throw
        ' without it. The assertion passes when there is no state file or when the file has no
        ' record.
        Assert.False(File.Exists(Path.Combine(VaultDir, ".vault", "state.xml")) AndAlso Record(outside) IsNot Nothing)
    End Sub

    <Fact>
    Public Sub Checkout_locks_the_file_for_this_session_and_undo_restores_the_checked_in_version()
        Dim frame As String = CheckedInFrame()
        ' The checked-in text, used after the undo to prove the file was restored.
        Dim checkedIn As String = File.ReadAllText(frame)

        Run("pdmpCheckout")
        ' On checkout the lock holds the OS user name and the vault directory as lock path.
        Assert.Equal(Environment.UserName, Record(frame)("mbsLockUser"))
        Assert.Equal(VaultDir, Record(frame)("mbsLockPath"))

        ' The test changes the file on disk and the parameter in the CAD, so the undo has to
        ' restore the disk copy and the CAD has to reload it.
        File.AppendAllText(frame, "param CHANGED=1" & Environment.NewLine)
        Cad.SetProperty(frame, "DESCRIPTION", "Changed", 0)
        Run("pdmpUndoCheckout")
        Assert.Equal("", Record(frame)("mbsLockUser"))
        Assert.Equal(checkedIn, File.ReadAllText(frame))

        ' The CAD's reload helper runs on its own; the model in the CAD is read again from disk.
        For attempt As Integer = 1 To 50
            ' The test polls up to 50 times at 100 ms, about 5 seconds, before the final assertion
            ' reports a timeout.
            If Parameter(frame, "DESCRIPTION") = "Frame" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("Frame", Parameter(frame, "DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub Get_latest_version_writes_the_vault_version_over_a_changed_file()
        Dim frame As String = CheckedInFrame()
        Dim checkedIn As String = File.ReadAllText(frame)
        ' The local file now differs from the vault copy, so the get has something to overwrite.
        File.WriteAllText(frame, "param DESCRIPTION=Changed")

        Run("pdmpGetLatestVersion")

        Assert.Equal(checkedIn, File.ReadAllText(frame))
    End Sub

    <Fact>
    Public Sub Get_version_writes_the_version_chosen_in_the_history()
        Dim frame As String = CheckedInFrame()
        Dim first As String = File.ReadAllText(frame)
        ' The test builds a second version with checkout, a parameter change and check-in, so the
        ' history offers both "1" and "2".
        Run("pdmpCheckout")
        Cad.SetProperty(frame, "DESCRIPTION", "Frame 2", 0)
        Run("pdmpCheckin")
        Assert.Equal("2", Record(frame)("Version"))
        ' A local edit marks the file, so the test can tell whether a get wrote over it.
        File.WriteAllText(frame, "param DESCRIPTION=Local")

        ' Cancelling the history dialog must leave the local file untouched.
        Answering("Cancel", Sub() Run("pdmpGetVersion"))
        Assert.Equal("param DESCRIPTION=Local", File.ReadAllText(frame))

        ' The test picks "1" in the dialog's only ListBox and presses its accept button.
        Answering(Sub(form)
                      AllControls(form).OfType(Of ListBox)().Single().SelectedItem = "1"
                      form.AcceptButton.PerformClick()
                  End Sub, Sub() Run("pdmpGetVersion"))

        Assert.StartsWith("History of frame.asm: ", Shown.Last())
        Assert.Equal(first, File.ReadAllText(frame))
    End Sub

    <Fact>
    Public Sub PostSave_adds_a_new_file_and_PostCopyAll_adds_the_copy()
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        ' Saving a model that the vault does not know registers it.
        Run("PostSaveHandler", Input("ModelFullName=" & bolt))
        Assert.NotNull(Record(bolt))

        ' Without DestModelName no copy is registered, and the global service's Properties must
        ' stay Nothing afterwards.
        Run("PostCopyAllHandler", Input("OrigModelFullName=" & bolt))
        Assert.Null(New XPlmComService.CGlobalService().Properties)
        Dim copy As String = Model("bolt_copy.prt", "DESCRIPTION=Bolt")
        Run("PostCopyAllHandler", Input("OrigModelFullName=" & bolt, "DestModelName=bolt_copy.prt"))
        Assert.NotNull(Record(copy))
    End Sub

    ''' <summary>Calls exProcToInProc with one EdmCmdDataCollection row for each list of fields.</summary>
    Private Sub VaultEvent(ParamArray rowFields As String()())
        ' Builds one EdmCmdDataCollection row for each array of "Name=Value" strings, parsed by
        ' Input.
        Dim rows As New CTable With {.Name = "EdmCmdDataCollection"}
        For Each fields As String() In rowFields
            rows.FieldCollectionTable.Add(Input(fields).ParameterList.FieldCollection)
        Next
        Dim pInput As IParameterList = New CParameterList
        ' The Vault field is the last segment of VaultDir.
        pInput.FieldCollection.AddField("Vault", Path.GetFileName(VaultDir))
        pInput.TableCollection.Add(rows)
        ' A late-bound call on Engine with an empty output list, which the test does not inspect.
        CallByName(Engine, "exProcToInProc", CallType.Method, pInput, New CParameterList)
    End Sub

    <Fact>
    Public Sub CAD_version_files_added_in_the_vault_leave_the_plain_file_of_the_highest()
        ' The PDM side has added both version files, copies of those outside the vault.
        For Each version As String In {"2", "3"}
            ' Each version file goes into the model folder and is registered there. A copy of the
            ' same name is kept in Root, and the vault events below name that copy as their second
            ' path.
            Dim versionFile As String = Model("gear.prt." & version, "DESCRIPTION=Gear " & version)
            File.Copy(versionFile, Path.Combine(Root, "gear.prt." & version))
            Run("PostSaveHandler", Input("ModelFullName=" & versionFile))
        Next

        ' Two events of type 12 are sent, the highest version first.
        VaultEvent({"meCmdType=12", "mbsStrData1=" & Path.Combine(Models, "gear.prt.3"), "mbsStrData2=" & Path.Combine(Root, "gear.prt.3")},
                   {"meCmdType=12", "mbsStrData1=" & Path.Combine(Models, "gear.prt.2"), "mbsStrData2=" & Path.Combine(Root, "gear.prt.2")})

        Dim gear As String = Path.Combine(Models, "gear.prt")
        Assert.NotNull(Record(gear))
        ' Only the plain gear.prt remains, and it holds the content of version 3, the highest.
        Assert.Equal("param DESCRIPTION=Gear 3", File.ReadAllText(gear).Trim())
        Assert.Equal({gear}, Directory.GetFiles(Models))
        ' A later save still registers a new file, so the event handling left the session usable.
        Dim bolt As String = Model("bolt.prt", "DESCRIPTION=Bolt")
        Run("PostSaveHandler", Input("ModelFullName=" & bolt))
        Assert.NotNull(Record(bolt))
    End Sub

    <Fact>
    Public Sub Renaming_a_file_that_an_assembly_uses_is_refused_outside_the_CAD()
        ' The bolt path is taken from the frame path by swapping the file name.
        Dim bolt As String = CheckedInFrame().Replace("frame.asm", "bolt.prt")
        Dim boltRecord As Dictionary(Of String, String) = Record(bolt)

        ' An event of type 15 asks to rename bolt.prt to nut.prt, with the bolt's file and folder
        ' IDs.
        VaultEvent({"meCmdType=15", "mbsStrData1=" & bolt, "mbsStrData2=" & Path.Combine(Models, "nut.prt"), "mlObjectID1=" & boltRecord("FileID"), "mlObjectID2=" & boltRecord("FolderID")})

        Assert.Equal(New XPlmComConnector.CXPlmComApplication().GetMessage("PDMP0113"), MUtilities.getErrorMessageFromGlobalSource())
    End Sub

    <Fact>
    Public Sub Change_state_offers_a_check_in_first_and_moves_the_file_on()
        Dim frame As String = CheckedInFrame()
        ' The checkout leaves the file locked, so the state change has to offer a check-in first,
        ' which the dialog answer "Yes" accepts.
        Run("pdmpCheckout")
        MGlobal.errorHandlerType = 0

        Answering("Yes", Sub() Run("pdmpChangeState"))

        ' The check-in took place, shown by the cleared lock and version 2, and the state moved
        ' from the first entry of States to the second.
        Assert.Equal("", Record(frame)("mbsLockUser"))
        Assert.Equal("2", Record(frame)("Version"))
        Assert.Equal(PDMPConnector.CPDMPConnector.States(1), Record(frame)("State"))
    End Sub
End Class
