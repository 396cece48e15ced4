Imports System.Windows.Forms
Imports System.Xml.Linq
Imports XPlmCreoParametricConnector

''' <summary>Vault jobs on the data card, properties, browser pages, navigation and rename.</summary>
Public Class CardTests
    Inherits Host

    ''' <summary>
    ''' The CAD session the card tests drive; the Host constructor clears the shared CCreoParametric
    ''' model, selection and rename lists and the active model, so each test starts with nothing
    ''' open.
    ''' </summary>
    Private ReadOnly Cad As New CCreoParametric
    ''' <summary>
    ''' The tools test deletes this file first, runs both tools, and then expects it to hold exactly
    ''' one line per started tool.
    ''' </summary>
    Private ReadOnly ToolLog As String = Path.Combine(Path.GetTempPath(), "xplm-tools.log")

    ''' <summary>
    ''' Model writes the file with NAME=VALUE entries as parameters and bare names as references.
    ''' Open then puts the file into the session before pdmpCheckin runs. Run passes an empty
    ''' pInput, so what gets checked in can only come from the CAD session and not from arguments.
    ''' </summary>
    Private Function CheckedIn(name As String, ParamArray lines As String()) As String
        Dim fullName As String = Model(name, lines)
        Cad.Open(fullName)
        Run("pdmpCheckin")
        Return fullName
    End Function

    ''' <summary>Sets a data-card variable of a file in the vault, as a user does on its card.</summary>
    Private Sub SetVariable(modelFullName As String, variable As String, value As String)
        ' The vault keeps its card values in this XML file below VaultDir, which the Host
        ' constructor deletes and recreates for every test.
        Dim stateFile As String = Path.Combine(VaultDir, ".vault", "state.xml")
        Dim state As XElement = XElement.Load(stateFile)
        ' Each Single throws unless exactly one match exists. So the model must appear in exactly
        ' one Row, which means it was checked in once, and that row must hold the named variable.
        state.Descendants("Row").Single(Function(r) r.Elements("Field").Any(Function(f) CStr(f.Attribute("Value")) = modelFullName)) _
            .Elements("Field").Single(Function(f) CStr(f.Attribute("Name")) = variable).SetAttributeValue("Value", value)
        ' The change is written back to disk, so the next entry point that reads the vault sees
        ' the new value.
        state.Save(stateFile)
    End Sub

    <Fact>
    Public Sub The_data_card_shows_the_variables_of_the_file()
        CheckedIn("bolt.prt", "DESCRIPTION=Bolt", "PART_NUMBER=B-1")

        ' Answering clicks OK on each modal form that opens and records the form's title and
        ' control texts in Shown.
        Answering("OK", Sub() Run("pdmpShowDataCard"))

        ' Single also proves that only one form opened. The card labels the values Description and
        ' Number, while the model's parameters are DESCRIPTION and PART_NUMBER.
        Assert.Contains("Description = Bolt", Shown.Single())
        Assert.Contains("Number = B-1", Shown.Single())
    End Sub

    <Fact>
    Public Sub Update_properties_and_title_block_write_the_vault_values_into_the_model()
        Dim bolt As String = CheckedIn("bolt.prt", "DESCRIPTION=Bolt", "PART_NUMBER=B-1")
        ' Braces in a value are plain text in the summary.
        SetVariable(bolt, "Description", "Bolt {M8}")
        ' A title block of one property still gets its summary.
        EditConfig("PDMPCreoParametricTransaction.xml",
                   Sub(xml) xml.Descendants("Field").Single(Function(f) CStr(f.Attribute("Name")) = "DRAWING_NUMBER").Remove())
        ' The Host sets errorHandlerType to 1. With 0, an error would open a message box, that box
        ' would land in Shown, and the count of 2 below would fail.
        MGlobal.errorHandlerType = 0

        Answering("OK", Sub()
                            Run("pdmpUpdateProperties")
                            Run("pdmpUpdateTitleblock")
                        End Sub)

        Assert.Equal("Bolt {M8}", Parameter(bolt, "DESCRIPTION"))
        ' The model file never had a REVISION line, so the value 1 can only have been written from
        ' the vault.
        Assert.Equal("1", Parameter(bolt, "REVISION"))
        Assert.Equal(2, Shown.Count)
        ' Each Shown entry starts with the form title followed by ": ", so the first form's title
        ' must begin with message R0165.
        Assert.StartsWith(New XPlmComConnector.CXPlmComApplication().GetMessage("R0165"), Shown(0))
    End Sub

    <Fact>
    Public Sub File_info_and_structure_pages_are_shown_in_the_internal_browser()
        Model("bolt.prt", "DESCRIPTION=Bolt")
        Model("sub.asm", "DESCRIPTION=Sub", "bolt.prt")
        Model("nut.prt", "DESCRIPTION=Nut")
        ' Only frame.asm is checked in. The other three files exist only on disk and enter the
        ' tree as references of frame.asm.
        Dim frame As String = CheckedIn("frame.asm", "DESCRIPTION=Frame", "sub.asm", "nut.prt")
        ' Pointing TEMP at a new folder under Root means Dispose deletes the written pages
        ' together with Root.
        Environment.SetEnvironmentVariable("TEMP", Directory.CreateDirectory(Path.Combine(Root, "temp")).FullName)

        Run("pdmpInfoFileData")
        Dim info As String = File.ReadAllText(CCreoParametric.LastBrowserUrl)
        Assert.Contains("frame.asm", info)
        Assert.Contains("Work in progress", info)

        ' Deleting the page means a stale info page cannot satisfy the tree assertions if the next
        ' page is written to the same path.
        File.Delete(CCreoParametric.LastBrowserUrl)
        Run("pdmpViewTreeInBrowser")
        Dim tree As String = File.ReadAllText(CCreoParametric.LastBrowserUrl)
        ' The root row has no arrow, its children have one. Rows are numbered through the tree and
        ' each names the row of its own parent.
        Assert.Matches("<tr id=""1"" data-parent-id=""0"">\s*<td class=""indent""></td>\s*<td>frame.asm</td>", tree)
        ' Rows are numbered depth-first. Frame is 1 with parent 0, sub is 2 under 1, bolt is 3
        ' under 2 with the deeper indent, and nut is 4 under 1.
        Assert.Matches("<tr id=""3"" data-parent-id=""2"">\s*<td class=""indent"">[^\n]*<img [^\n]*</td>\s*<td>bolt.prt</td>", tree)
        Assert.Matches("<tr id=""4"" data-parent-id=""1"">\s*<td class=""indent""><img [^\n]*</td>\s*<td>nut.prt</td>", tree)
    End Sub

    <Fact>
    Public Sub Open_file_opens_the_file_chosen_in_the_vault_and_nothing_when_cancelled()
        Dim bolt As String = CheckedIn("bolt.prt", "DESCRIPTION=Bolt")
        Cad.Close(bolt)
        ' Closing and erasing the file leaves it only in the vault, so any document active
        ' afterwards must have been opened by pdmpOpenFile.
        Cad.Erase(bolt, Nothing)

        Answering("Cancel", Sub() Run("pdmpOpenFile"))
        Assert.Equal("", Cad.GetActiveDocument())

        ' OK accepts the dialog with whatever it selects on opening, and the assertion expects
        ' that selection to be the bolt file.
        Answering("OK", Sub() Run("pdmpOpenFile"))
        Assert.Equal(bolt, Cad.GetActiveDocument())
    End Sub

    <Fact>
    Public Sub Explorer_and_search_tool_are_started_with_the_file_and_the_vault()
        Dim bolt As String = CheckedIn("bolt.prt", "DESCRIPTION=Bolt")
        Dim tools As String = Path.Combine(Stubs, "tools")
        ' Putting the tools folder first on PATH makes the bare command explorer resolve to the
        ' file in that folder.
        Environment.SetEnvironmentVariable("PATH", tools & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        SetProperty("PDMPPathToSearchTool", Path.Combine(tools, "search"))
        File.Delete(ToolLog)

        Run("pdmpOpenPDMPVault")
        Run("pdmpOpenToolForSearching")

        ' The pause gives the started tools time to write their lines before the log is read.
        Threading.Thread.Sleep(500)
        ' Sorting makes the comparison independent of which tool writes first. Sorted this way,
        ' the explorer line always comes before the search line.
        Assert.Equal({"explorer /select," & bolt, "search /V:" & Path.GetFileName(VaultDir) & " /HP"}, File.ReadAllLines(ToolLog).OrderBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub Rename_checks_the_new_name_and_renames_the_file_in_the_vault_and_the_CAD()
        Dim bolt As String = CheckedIn("bolt.prt", "DESCRIPTION=Bolt")
        Dim frame As String = CheckedIn("frame.asm", "DESCRIPTION=Frame", "bolt.prt")
        ' Checking in frame.asm opened it last, so opening bolt again makes bolt the model that
        ' pdmpRename acts on.
        Cad.Open(bolt)
        Dim refused As New List(Of Boolean)

        Answering(Sub(form)
                      Dim ui As RenameInputUI = DirectCast(form, RenameInputUI)
                      ui.TextBox_ModelName.Text = "nut.asm"
                      ' The OK button is read while the name has the extension .asm, which differs
                      ' from the model's .prt. Only the name nut.prt is then accepted.
                      refused.Add(ui.Button_OK.Enabled)
                      ui.TextBox_ModelName.Text = "nut.prt"
                      ui.Button_OK.PerformClick()
                  End Sub, Sub() Run("pdmpRename"))

        Dim nut As String = Path.Combine(Models, "nut.prt")
        Assert.Equal({False}, refused)
        Assert.True(File.Exists(nut))
        Assert.False(File.Exists(bolt))
        Assert.Equal(nut, Cad.GetActiveDocument())
        ' The reference inside frame.asm is rewritten to the full new path, not only the file on
        ' disk.
        Assert.Contains("ref " & nut, File.ReadAllText(frame))
    End Sub
End Class
