' Collects the entry points that the host calls by method name, each taking an input and an output
' document, and routes them to helper modules for vault commands, CAD events, file-format plug-in
' queries, conversion and batched vault event rows. Most entry points share one shape: logStart, a
' single delegated call, errorhandler in the Catch and logEnd in the Finally, with pInput and
' pOutput often left unread. State travels through members not declared in this class, chiefly
' errorHandlerType, errorMessage, xplmCAD and xplmGlobalService; convert_doer and exProcToInProc
' save errorHandlerType and restore it in their Finally blocks. Three dispatchers carry most of
' the logic: ProeEvent_CallBackNotify calls a method of a fresh instance by the name given in
' CALLBACKINPUTMETHOD, convert_exProcToInproc packs conversion input into a field collection that
' names convert_doer as the callback method, and exProcToInProc routes each row of an event table
' by its meCmdType.
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports XPlmUtility
Imports XPlmComDataTypes
Imports System.IO


''' <summary>
''' Hidden from COM type registration; members are reached through late binding by name, which is
''' how ProeEvent_CallBackNotify invokes them with CallByName on a new instance.
''' </summary>
<ComVisible(False)>
Public Class CMainModule
#Region "SimpleMacro"
    ''' <summary>
    ''' Opens the model named by ModelFullName, traverses it with the custom-properties filter and
    ''' hangs the traversal result as the only child of a new result document, then closes and
    ''' erases the model. The outer Finally runs on every path, including the early Exit Sub, so a
    ''' parameter list with STATUS, ERRORDESCRIPTION and ResultDocument is always handed to
    ''' xplmGlobalService.ParameterList.
    ''' </summary>
    Public Sub XPLMTest(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        'hide dev action, you can delete it. It is un-documented for user.
        Dim xplmRsltDoc As XPlmComDataTypes.CXPlmDocument = Nothing
        Try
            logStart()
            ' Mode 1 is set before any work and is not restored by this method, so later callers
            ' see mode 1 too; exProcToInProc describes mode 1 as writing the message to the global
            ' source object.
            errorHandlerType = 1

            '
            ' This hook is used to initialize global variables and to instantiate
            ' your CAD application as a Visual Basic object.
            ' Typically, the standard "GetApplication" code is placed here.
            If initApplication() = False Then
                ' Exit Sub inside the Try still runs the outer Finally, so even when the
                ' application cannot be initialised a result list with STATUS and an empty
                ' ResultDocument is published.
                Exit Sub
            End If

            ' The three checks run in order, each guarding the member access in the next; a thrown
            ' message goes to errorhandler in the outer Catch.
            If pInput Is Nothing Then Throw New Exception("pInput is nothing")
            If pInput.ParameterList Is Nothing Then Throw New Exception("pInput.ParameterList is nothing")
            If pInput.ParameterList.FieldCollection Is Nothing Then Throw New Exception("pInput.ParameterList.FieldCollection is nothing")

            Dim traverseOpts As New XPlmComDataTypes.CTraverseOptions
            Dim fileFullPath As String

            fileFullPath = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            Call log(3, String.Format("ModelFullName to work on: {0}", fileFullPath))

            ' Trim makes a name of only spaces count as missing; throwing here, before Open, means
            ' the inner Try is never entered, so no Close or Erase is attempted on a path that was
            ' never opened.
            If fileFullPath.Trim().Length = 0 Then Throw New Exception("No ModelFullName as input parameter set")

            ' Open sits outside the inner Try, so if it throws the Close and Erase in the inner
            ' Finally do not run.
            xplmCAD.Open(fileFullPath)

            Try
                ' The filter has to be set on traverseOpts before TraverseGeneric reads it; the
                ' same options object is the one created above.
                PrepareCustomPropertiesTraverseFilter(traverseOpts)
                Dim xplmDoc As XPlmComDataTypes.IXPlmDocument = xplmCAD.TraverseGeneric(fileFullPath, traverseOpts)


                ' A Nothing traversal becomes an exception carrying resource text 0037; it still
                ' passes through the inner Finally, so the model is closed and erased before the
                ' outer Catch handles it.
                If xplmDoc Is Nothing Then
                    Throw New Exception(GetResourceText("0037", ""))
                End If

                ' Creates the result document with an empty parameter list; the traversal result
                ' is then its only child, since Children is replaced rather than appended to.
                If xplmRsltDoc Is Nothing Then
                    xplmRsltDoc = New XPlmComDataTypes.CXPlmDocument
                    xplmRsltDoc.ParameterList = New XPlmComDataTypes.CParameterList
                End If

                xplmRsltDoc.Children = New CXPlmDocumentCollection
                xplmRsltDoc.Children.Add(xplmDoc)
            Finally
                ' The option collection holds just EraseAll = 1 and is built fresh in the Finally,
                ' so it exists whether or not the traversal succeeded.
                Dim pl1 As CFieldCollection
                pl1 = New CFieldCollection
                pl1.AddField("EraseAll", "1")

                ' The model is closed before it is erased, using the same path that was opened
                ' above, also when the traversal failed. Erase receives EraseAll = 1 as its option
                ' list.
                xplmCAD.Close(fileFullPath)
                xplmCAD.Erase(fileFullPath, pl1)
            End Try
            logEnd()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            '
            ' Build a string containing a possible error message and return it in Field("MSG").
            ' Variable Macro is used from PDMP to detect, if an error was detected in the
            ' VBA-Script. If so, set variable Macro = 0. This initiates the IDPM to display
            ' an error message through the calling VBScript
            '
            Dim RsltPl As XPlmComDataTypes.CParameterList
            Dim ErrorField As XPlmComDataTypes.IField
            Dim StatusField As XPlmComDataTypes.IField
            ' A new list is built for every call; each field is looked up before it is added, so a
            ' field the new list already carries is reused instead of duplicated.
            RsltPl = New XPlmComDataTypes.CParameterList
            ErrorField = RsltPl.FieldCollection.getItemByName("ERRORDESCRIPTION")
            StatusField = RsltPl.FieldCollection.getItemByName("STATUS")

            If ErrorField Is Nothing Then
                ErrorField = New XPlmComDataTypes.CField
                ErrorField.Name = "ERRORDESCRIPTION"
                RsltPl.FieldCollection.Add(ErrorField)
            End If
            If StatusField Is Nothing Then
                StatusField = New XPlmComDataTypes.CField
                StatusField.Name = "STATUS"
                RsltPl.FieldCollection.Add(StatusField)
            End If

            ' With errorMessage "x" the client gets STATUS Error and ERRORDESCRIPTION x; with
            ' Nothing or an empty string it gets STATUS Ready and an empty ERRORDESCRIPTION.
            If Not String.IsNullOrEmpty(errorMessage) Then
                ErrorField.Value = errorMessage
                StatusField.Value = "Error"
            Else
                ErrorField.Value = ""
                StatusField.Value = "Ready"
            End If
            ' INSERT YOUR AUTOMATISM CODE HERE.
            RsltPl.FieldCollection.AddField("ResultDocument", xplmRsltDoc)
            ' Afterwards errorMessage is cleared, so the next call starts without this call's
            ' message, and RsltPl replaces the global parameter list as the value handed back.
            xplmCAD.GetOpenDocuments("")
            ' End of AUTOMATISM COde

            errorMessage = String.Empty
            'transfer back to client
            xplmGlobalService.ParameterList = RsltPl
        End Try
    End Sub
#End Region

    'DebugFunctions
#Region "DebugFuntions"

    ''' <summary>
    ''' Shows the about dialog with xplmApp as owner, then forwards the fixed name DebugFunctions
    ''' with two new empty documents to MEvent.HandleDebugFunction; the caller's documents are not
    ''' passed on.
    ''' </summary>
    Sub pdmpInfo(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        ' Exit Sub inside the Try still runs the Finally, so in this and the wrappers below logEnd
        ' runs exactly once on the normal path and on the error path alike.
        Try
            logStart()
            Dim AboutDlg As New XPlmComDialogs.CXPlmAboutDlg

            AboutDlg.Show(xplmApp)

            Dim sDebugFuncton As String
            Dim debugToInput As XPlmComDataTypes.IXPlmDocument
            Dim debugToOutput As XPlmComDataTypes.IXPlmDocument
            sDebugFuncton = "DebugFunctions"
            debugToInput = New CXPlmDocument
            debugToOutput = New CXPlmDocument

            Call MEvent.HandleDebugFunction(sDebugFuncton, debugToInput, debugToOutput)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


#End Region

    'Command
#Region "Command"
    ''' <summary>
    ''' Passes Nothing to MUtilities.connect; the input documents are not read.
    ''' </summary>
    Sub connect(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        'hide dev action. It is undocumented for user
        Try
            logStart()

            Call MUtilities.connect(Nothing)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of connect with no arguments; errors are handled by errorhandler like every
    ''' other wrapper here.
    ''' </summary>
    Sub disconnect(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        'hide dev action. It is undocumented for user
        Try
            logStart()

            Call MUtilities.disconnect()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the search tool through openPdmpToolForSearching; no data from pInput is passed.
    ''' </summary>
    Sub pdmpOpenToolForSearching(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call openPdmpToolForSearching()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' This command and its Selected variant below make the same openPDMPVault call with no
    ''' arguments, so they differ only in their entry names.
    ''' </summary>
    Sub pdmpOpenPDMPVault(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call openPDMPVault()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpOpenPDMPVaultSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call openPDMPVault()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region

    'Properties
#Region "Properties"
    ''' <summary>
    ''' Both data-card commands call showProperties with no arguments, so the plain and Selected
    ''' variants behave the same from this class's side.
    ''' </summary>
    Sub pdmpShowDataCard(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            showProperties()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


    Sub pdmpShowDataCardSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            showProperties()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' The string argument chooses the update mode of updateProperties: UpdateProperties here and
    ''' in the Selected variant, UpdateTitleBlock in the two title-block commands below.
    ''' </summary>
    Sub pdmpUpdateProperties(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            updateProperties("UpdateProperties")
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpUpdatePropertiesSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            updateProperties("UpdateProperties")
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Same helper as pdmpUpdateProperties; only the mode string UpdateTitleBlock differs.
    ''' </summary>
    Sub pdmpUpdateTitleblock(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            updateProperties("UpdateTitleBlock")
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


    Sub pdmpUpdateTitleblockSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            updateProperties("UpdateTitleBlock")
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region

    'Ownership and Version	
#Region "Ownership and Version"
#Region "Access"
    ''' <summary>
    ''' Checkin receives an empty string and True in both the plain and the Selected command, so
    ''' they reach MAccess with identical arguments.
    ''' </summary>
    Sub pdmpCheckin(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call MAccess.Checkin("", True)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpCheckinSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call MAccess.Checkin("", True)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Checkout takes no arguments; the plain and Selected variants call it identically.
    ''' </summary>
    Sub pdmpCheckout(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call MAccess.Checkout()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpCheckoutSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call MAccess.Checkout()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Both undo-checkout commands call UndoCheckout with no arguments.
    ''' </summary>
    Sub pdmpUndoCheckout(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call UndoCheckout()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpUndoCheckoutSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call UndoCheckout()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

#End Region

    'History
#Region "History"
    ''' <summary>
    ''' Both get-version commands call getVersion with no arguments; the latest-version pair below
    ''' works the same way with getLatestVersion.
    ''' </summary>
    Sub pdmpGetVersion(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            getVersion()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpGetVersionSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            getVersion()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpGetLatestVersion(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            getLatestVersion()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpGetLatestVersionSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            getLatestVersion()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region
#End Region

    'Lifecycle
#Region "Lifecycle"
#Region "Load"
    ''' <summary>
    ''' Passes String.Empty rather than a name from pInput, so which file is opened is decided
    ''' inside MLoad.OpenFile; loadFromPDMP, by contrast, passes each ModelFullName from its table.
    ''' </summary>
    Sub pdmpOpenFile(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Dim filename As String = String.Empty
            MLoad.OpenFile(filename)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

#End Region

#Region "State"
    ''' <summary>
    ''' Both state-change commands call changeState with no arguments.
    ''' </summary>
    Sub pdmpChangeState(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call changeState()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpChangeStateSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call changeState()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region

#Region "View"
    ''' <summary>
    ''' The Boolean is False here and in the Selected variant and True in the two tree-view commands
    ''' below; that flag is the only difference between the four.
    ''' </summary>
    Sub pdmpInfoFileData(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call ShowInfoInInternalBrowser(False)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpInfoFileDataSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call ShowInfoInInternalBrowser(False)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpViewTreeInBrowser(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call ShowInfoInInternalBrowser(True)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


    Sub pdmpViewTreeInBrowserSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call ShowInfoInInternalBrowser(True)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Both rename commands call Rename with no arguments.
    ''' </summary>
    Sub pdmpRename(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call Rename()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub pdmpRenameSelected(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Call Rename()
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

#Region "Event"

#Region "AddinEvent"
    ''' <summary>
    ''' initApplication runs before logStart and its result is not checked, then the connection id
    ''' file is registered before the working directory is set; if registration throws, the working
    ''' directory is not set.
    ''' </summary>
    Sub StartEventHandler(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            initApplication()

            logStart()

            Call MUtilities.RegisterCreoParametricPDMPConnectionIdPIDFile()
            Call MUtilities.setWorkingDirectoryOnStartup()

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of StartEventHandler that unregisters the connection id file; it does not call
    ''' initApplication first.
    ''' </summary>
    Sub ExitEventHandler(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            Call MUtilities.UnregisterCreoParametricPDMPConnectionIdPIDFile()

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub
#End Region

#Region "SaveEvent"
    ''' <summary>
    ''' Does nothing unless PostSaveEventEnabled is True and pInput is present; a missing
    ''' ParameterList or a blank ModelFullName is only logged, so a saved model named "  " is
    ''' trimmed to length 0 and never added to the vault.
    ''' </summary>
    Sub PostSaveHandler(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            If PostSaveEventEnabled = True Then
                If Not pInput Is Nothing Then
                    If Not pInput.ParameterList Is Nothing Then
                        Dim myFilename As String
                        myFilename = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        If myFilename.Trim().Length > 0 Then
                            ' A fresh Nothing document is handed to AddFilesToVault for output;
                            ' its value is not read afterwards.
                            Dim pOutput2 As XPlmComDataTypes.IXPlmDocument = Nothing
                            AddFilesToVault(myFilename, pOutput2, False)
                        Else
                            Call log(3, "ModelFullName is empty")
                        End If
                    Else
                        Call log(3, "ParameterList is empty")
                    End If
                End If
            End If

            Exit Sub

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub PostSaveAllHandler(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            log(g_LogLevel_Production, "PostSaveAllHandler not yet implemented.")
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


#End Region

#Region "CopyEvent"

    ''' <summary>
    ''' Runs the post-copy work only when PostCopyAllEventEnabled is set, reading OrigModelFullName
    ''' as the source and DestModelName as the destination; a missing value of either is logged and
    ''' ends the handler before any shared state is touched.
    ''' </summary>
    Sub PostCopyAllHandler(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        ' Tracks whether xplmGlobalService.Properties already existed on entry, so the Finally can
        ' put the shared collection back the way it was found.
        Dim isGlobalSet As Boolean = True ' did already exist
        Try

            logStart()

            If PostCopyAllEventEnabled Then

                log(3, "Handle PostCopyEvent")
                If Not pInput Is Nothing AndAlso pInput.ParameterList IsNot Nothing Then
                    Dim ModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("OrigModelFullName")

                    If String.IsNullOrEmpty(ModelFullName) Then
                        log(3, "ModelFullName is empty")
                        Exit Sub
                    End If

                    Dim destinationname As String = pInput.ParameterList.FieldCollection.getItemByName2("DestModelName")
                    If String.IsNullOrEmpty(destinationname) Then
                        log(3, "Destination Name is empty")
                        Exit Sub
                    End If

                    ' If Properties is Nothing, a new collection is created and isGlobalSet
                    ' becomes False; the Finally then sets Properties back to Nothing instead of
                    ' removing the single field.
                    If xplmGlobalService.Properties Is Nothing Then
                        isGlobalSet = False
                        xplmGlobalService.Properties = New CFieldCollection
                    End If
                    ' The InPostCopyAllHandler marker is visible on the shared Properties only
                    ' while this handler runs; the Finally removes it on every exit path,
                    ' including exceptions.
                    xplmGlobalService.Properties.AddField("InPostCopyAllHandler", "true")

                    ' Template sources are logged and skipped, so neither the vault connection nor
                    ' the add step runs for them.
                    If originalIsAnyTemplateObject(ModelFullName) Then
                        log(3, "Source object is a template. No action.")
                    Else
                        '#11227 FIX
                        connectToSolidWorksPdm(ModelFullName)

                        ' The vault connection for the source path is opened before
                        ' AddCopiedFilesToVault is called with the source and destination names.
                        log(3, "Got Parameter: " + ModelFullName + " and " + destinationname)
                        AddCopiedFilesToVault(ModelFullName, destinationname)
                    End If

                Else
                    log(3, "ParameterList is empty")
                End If
            End If

            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            ' The null-conditional call covers the case where the feature is disabled or the
            ' handler exits early and Properties was never created.
            If isGlobalSet Then
                xplmGlobalService.Properties?.RemoveByName("InPostCopyAllHandler")
            Else
                xplmGlobalService.Properties = Nothing
            End If
            logEnd()
        End Try
    End Sub
#End Region

#Region "EventNotifications"
    'These Cause PDMP to check variable proeCallOptions
    Public Sub CreoParametricEvent_StartNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        ' Forwards to HandleEvent only when the property named after this event returns exactly
        ' TRUE, and passes that same name as the event key; the four notify methods below follow
        ' the same gate with their own names.
        Try
            logStart()

            If GetXPlmProperty("CreoParametricEvent_StartNotify", True) = "TRUE" Then
                HandleEvent("CreoParametricEvent_StartNotify", pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Same gate and forwarding as the start notification, keyed by CreoParametricEvent_ExitNotify.
    ''' </summary>
    Public Sub CreoParametricEvent_ExitNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            If GetXPlmProperty("CreoParametricEvent_ExitNotify", True) = "TRUE" Then
                HandleEvent("CreoParametricEvent_ExitNotify", pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Same gate and forwarding, keyed by CreoParametricEvent_PostSaveNotify.
    ''' </summary>
    Public Sub CreoParametricEvent_PostSaveNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            If GetXPlmProperty("CreoParametricEvent_PostSaveNotify", True) = "TRUE" Then
                HandleEvent("CreoParametricEvent_PostSaveNotify", pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Same gate and forwarding, keyed by CreoParametricEvent_PostSaveAllNotify.
    ''' </summary>
    Public Sub CreoParametricEvent_PostSaveAllNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            If GetXPlmProperty("CreoParametricEvent_PostSaveAllNotify", True) = "TRUE" Then
                HandleEvent("CreoParametricEvent_PostSaveAllNotify", pInput, pOutput)
            End If
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Same gate and forwarding, keyed by CreoParametricEvent_PostCopyAllNotify.
    ''' </summary>
    Public Sub CreoParametricEvent_PostCopyAllNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            If GetXPlmProperty("CreoParametricEvent_PostCopyAllNotify", True) = "TRUE" Then
                HandleEvent("CreoParametricEvent_PostCopyAllNotify", pInput, pOutput)
            End If

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


#End Region

#End Region

#Region "FileFormatPluginHandler"
    ''' <summary>
    ''' This event hook is a callback from Creo Parametric that is used if the command
    ''' "CreoParametricConnector.ICreoParametric.InvokeFileFormatPlugIn".
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <remarks></remarks>
    Sub ProeEvent_CallBackNotify(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            ' A new instance is enough because the state these methods use is not declared in this
            ' class; the instance only serves as the target of the late-bound call.
            Dim pdmpToCreo As New CMainModule

            ' CALLBACKINPUTMETHOD names the method to run; for example, the value convert_doer
            ' makes CallByName call convert_doer(pInput, pOutput) on the new instance, and that
            ' function's Boolean result is dropped here.
            Dim ProeRuleOption As String = pInput.ParameterList.FieldCollection.getItemByName2("CALLBACKINPUTMETHOD")
            ' An empty method name is logged with this method's name and ends the call before
            ' anything is invoked.
            If ProeRuleOption.Length = 0 Then
                Call log(3, "Missing CALLBACKINPUTMETHOD parameter in " & MethodBase.GetCurrentMethod.Name)
                Exit Sub
            End If

            ' CallByName resolves the name at run time; an unknown name or a mismatched signature
            ' raises an exception that errorhandler receives in the Catch below.
            CallByName(pdmpToCreo, ProeRuleOption, CallType.Method, pInput, pOutput)
            logEnd()
        Catch ex As Exception
            errorhandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Description: Loads a file from PDMP Into PTC Creo.  If a file is being upgraded, 
    ''' make sure to include the ME_LOG records.
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Sub loadFromPDMP(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                     ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            ' Stays Nothing unless the EdmCmdDataCollection field exists, so every way of missing
            ' input ends at the single "input table is Nothing" log below.
            Dim edmCmdDataTable As XPlmComDataTypes.ITable = Nothing
            If pInput IsNot Nothing AndAlso pInput.ParameterList IsNot Nothing Then
                log(3, String.Format("Data from external: {0}{1}", vbCrLf, pInput.ParameterList.toString()))

                Dim pf As XPlmComDataTypes.IField = pInput.ParameterList.FieldCollection.getItemByName("EdmCmdDataCollection")
                If pf IsNot Nothing Then
                    ' CType throws InvalidCastException if the field holds something other than an
                    ' ITable; the outer Catch then handles it and no file is opened.
                    edmCmdDataTable = CType(pf.Value, XPlmComDataTypes.ITable)
                End If

                If edmCmdDataTable IsNot Nothing Then
                    log(3, String.Format("EdmCmdDataCollectionField from external contains: {0}{1}", vbCrLf, edmCmdDataTable.toString()))
                End If
            Else
                log(3, "Input data for loading are empty")
            End If

            If edmCmdDataTable IsNot Nothing Then

                ' Each row contributes its ModelFullName; with three rows where the second fails
                ' to open, the first and third are still opened and errorhandler is called once
                ' for the second.
                For Each fc As XPlmComDataTypes.IFieldCollection In edmCmdDataTable.FieldCollectionTable
                    Dim filename As String = fc.getItemByName2("ModelFullName")
                    Try
                        MLoad.OpenFile(filename)
                    Catch ex As Exception
                        errorhandler(ex) 'log the exception and ignore it
                    End Try
                Next
            Else
                log(3, "input table is Nothing")
            End If
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Entry point to convert one file in another format
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    ''' <returns></returns>
    Function convert(ByRef pInput As XPlmComDataTypes.IParameterList, ByRef pOutput As XPlmComDataTypes.IParameterList) As Boolean
        ' Default False is what the caller receives when convert_exProcToInproc throws; otherwise
        ' its result is returned unchanged.
        Dim result As Boolean = False
        logStart()
        Try

            ' All conversion work, including the error reporting into pOutput, happens in
            ' convert_exProcToInproc.
            result = convert_exProcToInproc(pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Collects the target format and the EdmCmdDataCollection table into a new field collection
    ''' that names convert_doer as both MethodName and CALLBACKINPUTMETHOD, assigns it to a new
    ''' CGlobalService, then turns any message found in the global error source into an ErrorMessage
    ''' field of pOutput and a False result.
    ''' </summary>
    Function convert_exProcToInproc(ByRef pInput As XPlmComDataTypes.IParameterList, ByRef pOutput As XPlmComDataTypes.IParameterList) As Boolean
        Dim result As Boolean = True
        Try

            logStart(2)


            'reset error message
            resetErrorMessageInGlobalSource()

            ' The field names here are the ones convert_doer reads from its input: TargetFormat
            ' and EdmCmdDataCollection.
            Dim globalFC As CFieldCollection = New CFieldCollection

            'now we are in inproc
            globalFC.AddField("MethodName", "convert_doer") 'ONLY for convert_doer function
            globalFC.AddField("CALLBACKINPUTMETHOD", "convert_doer")  'call again convert_doer in inproc as well

            Dim targetfileFormat As String = pInput.FieldCollection.getItemByName2("TargetFormat")
            globalFC.AddField("TargetFormat", targetfileFormat)
            ' The table is read from pInput.TableCollection but stored as a field value, because
            ' convert_doer looks it up as a field of its parameter list and casts the value back
            ' to ITable.
            Dim EdmCmdData As XPlmComDataTypes.ITable = pInput.TableCollection.getItemByName("EdmCmdDataCollection")
            globalFC.AddField("EdmCmdDataCollection", EdmCmdData)
            log(4, "Calling convert doer function")
            Dim fileFormatTask As New XPlmComService.CGlobalService
            fileFormatTask.FieldCollection = globalFC

            ' The global source was reset at the start of this call, so a message found here was
            ' set after that reset, for example by convert_doer through
            ' setErrorMessageToGlobalSource.
            Dim ErrorMessage As String = getErrorMessageFromGlobalSource()

            If String.IsNullOrEmpty(ErrorMessage) Then
                log(4, "Conversion function was successful")
            Else
                log(4, "Conversion function produced an error: " & ErrorMessage)
                ' Messages accumulate in one field: an existing ErrorMessage "A" and a new message
                ' "B" become "A", a line break, then "B".
                Dim fld As XPlmComDataTypes.IField = pOutput.FieldCollection.getItemByName("ErrorMessage")
                If fld Is Nothing Then
                    fld = New XPlmComDataTypes.CField
                    fld.Name = "ErrorMessage"
                    fld.Value = ErrorMessage
                    pOutput.FieldCollection.Add(fld)
                Else
                    fld.Value = fld.StringValue & System.Environment.NewLine & ErrorMessage
                End If
                result = False
            End If

        Catch ex As Exception
            errorhandler(ex)
            result = False
        Finally
            logEnd(2)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts every row's ModelFullName to TargetFormat with MConvert.ConvertModel and returns
    ''' True if at least one conversion answered OK; failures are written to the global error source
    ''' rather than raised.
    ''' </summary>
    Function convert_doer(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean
        Dim result As Boolean = False

        ' The caller's error mode is saved so the Finally can restore it after mode 1 has been
        ' forced for the conversion.
        Dim handlerType As Long = errorHandlerType
        errorHandlerType = 1
        ' This local hides the shared errorMessage used by XPLMTest, so conversion messages leave
        ' the method only through setErrorMessageToGlobalSource.
        Dim errorMessage As String = ""
        Try

            logStart(3)

            Dim targetfileFormat As String = ""
            Dim EdmCmdData As XPlmComDataTypes.ITable = Nothing

            ' Missing input leaves targetfileFormat empty and EdmCmdData Nothing, which ends in
            ' the "undefined" log below and a False result.
            If pInput IsNot Nothing AndAlso
                pInput.ParameterList IsNot Nothing AndAlso
                pInput.ParameterList.FieldCollection IsNot Nothing Then

                targetfileFormat = pInput.ParameterList.FieldCollection.getItemByName2("TargetFormat")

                Dim f As XPlmComDataTypes.IField = pInput.ParameterList.FieldCollection.getItemByName("EdmCmdDataCollection")
                If f IsNot Nothing Then
                    EdmCmdData = CType(f.Value, XPlmComDataTypes.ITable)
                End If
            Else
                log(g_LogLevel_BugTracing, "Input data for conversion are undefined")
            End If

            If EdmCmdData IsNot Nothing AndAlso EdmCmdData.FieldCollectionTable IsNot Nothing Then

                For Each fc As XPlmComDataTypes.IFieldCollection In EdmCmdData.FieldCollectionTable
                    Dim fullFilename As String = fc.getItemByName2("ModelFullName")

                    ' An empty target format skips every row, so the function returns False
                    ' without calling ConvertModel.
                    If Not String.IsNullOrEmpty(targetfileFormat) Then
                        Try
                            Dim res As String = MConvert.ConvertModel(fullFilename, targetfileFormat)
                            ' String.Equals with two strings compares ordinally, so only an exact
                            ' OK counts; with rows A returning OK and B returning another text,
                            ' the result is True and B's message is still placed in the global
                            ' source.
                            If String.Equals("OK", res) Then
                                result = True
                            Else
                                errorMessage = fullFilename & ": " & GetResourceText("0092", "PDMP") & ": " & res
                                log(g_LogLevel_BugTracing, errorMessage)
                                setErrorMessageToGlobalSource(errorMessage)
                            End If
                        Catch ex As Exception
                            ' An exception from one file is turned into the same kind of message
                            ' as a non-OK answer, and the loop continues with the next row.
                            errorMessage = fullFilename & ": " & GetResourceText("0092", "PDMP") & ": " & ex.Message
                            log(g_LogLevel_BugTracing, errorMessage)
                            setErrorMessageToGlobalSource(errorMessage)
                        End Try
                    End If
                Next
            Else
                log(g_LogLevel_BugTracing, "Input table for conversion is undefined")
            End If
        Catch ex As Exception
            ' Errors outside the per-file handling, such as a failed cast of the table field, are
            ' reported to the global source and to errorhandler, and the result stays False.
            errorMessage = GetResourceText("0092", "PDMP") & ex.Message
            setErrorMessageToGlobalSource(errorMessage)
            errorhandler(ex)
        Finally
            errorHandlerType = handlerType
            logEnd(3)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' This wrapper and those below it forward both documents unchanged to the handler of the same
    ''' name in MFileFormatPluginHandler, which fills pOutput; the wrappers add only logging and
    ''' error handling.
    ''' </summary>
    Sub GetConfigurations(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                            ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()

            MFileFormatPluginHandler.GetConfigurations(pInput, pOutput)

        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetModelMember(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                            ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetModelMember(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetActiveConfiguration(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                               ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetActiveConfiguration(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetActiveConfig(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetActiveConfig(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub RefGetAll(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.RefGetAll(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the others, RefSetPath and RefSetPathInternal take their documents ByVal, so the
    ''' handler can change the documents' contents but cannot replace the caller's references.
    ''' </summary>
    Sub RefSetPath(ByVal pInput As XPlmComDataTypes.CXPlmDocument,
                   ByVal pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.RefSetPath(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub RefSetPathInternal(ByVal pInput As XPlmComDataTypes.CXPlmDocument,
                       ByVal pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.RefSetPathInternal(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetAllReferences(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetAllReferences(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetRefConfigInfo(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetRefConfigInfo(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetConfigInfo(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetConfigInfo(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub AttribSet(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.AttribSet(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub SetAttributsFromModelForAttribSet(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.SetAttributsFromModelForAttribSet(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub AttribGet(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.AttribGet(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub GetAttributsFromModelForAttribGet(ByRef pInput As XPlmComDataTypes.CXPlmDocument,
                             ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            MFileFormatPluginHandler.GetAttributsFromModelForAttribGet(pInput, pOutput)
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

#End Region

#Region "Debug"

    Sub RootParameterListToString(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            ' Traverses the active document with TraverseMode.StandardComponentsFalse and shows
            ' the root parameter list as plain text; the next method shows the same list as XML.
            Dim s1 As String = MUtilities.DoTraverseModel(xplmCAD.GetActiveDocument(), TraverseMode.StandardComponentsFalse).ParameterList.toString
            Call frmDebug.ShowDebugForm(s1, False)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub RootParameterListToXmlString(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Dim s1 As String = MUtilities.DoTraverseModel(xplmCAD.GetActiveDocument(), TraverseMode.StandardComponentsFalse).ParameterList.toXMLString
            Call frmDebug.ShowDebugForm(s1, False)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub RootStrucutreParameterListToString(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            ' CType throws if the traversal returns an IXPlmDocument that is not a CXPlmDocument;
            ' the dialog receives False here and True in the XML variant below.
            Dim xp1 As XPlmComDataTypes.CXPlmDocument = CType(MUtilities.DoTraverseModel(xplmCAD.GetActiveDocument(), TraverseMode.StandardComponentsFalse), XPlmComDataTypes.CXPlmDocument)
            Call frmStructureDebug.ShowDialogEx(xp1, False)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub

    Sub RootStrucutreParameterListToXMLString(ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument)
        Try
            logStart()
            Dim xp1 As XPlmComDataTypes.CXPlmDocument = CType(MUtilities.DoTraverseModel(xplmCAD.GetActiveDocument(), TraverseMode.StandardComponentsFalse), XPlmComDataTypes.CXPlmDocument)
            Call frmStructureDebug.ShowDialogEx(xp1, True)
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            Exit Sub
        Finally
            logEnd()
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Walks every row of the EdmCmdDataCollection table, calls the MEvent action matching the
    ''' row's meCmdType, collects source-to-target pairs from rows of type 12 and finally sends
    ''' those pairs as one addFiles request through xplmPLM.InvokeMethod.
    ''' </summary>
    Sub exProcToInProc(ByRef pInput As XPlmComDataTypes.IParameterList, ByRef pOutput As XPlmComDataTypes.IParameterList)
        ' Saved on entry and restored in the Finally, because some row types switch the shared
        ' error mode to 1.
        Dim handlerType As Long = errorHandlerType
        Try
            initApplication()

            logStart(3)

            ' A missing input list or table ends the call without any action; the Finally still
            ' restores the error mode and calls logEnd.
            If pInput Is Nothing Then Exit Sub
            Dim t As XPlmComDataTypes.ITable = pInput.getTable("EdmCmdDataCollection")
            If t Is Nothing OrElse t.FieldCollectionTable Is Nothing Then Exit Sub

            ' The main module name of the current process is logged so the trace shows which
            ' executable made the call.
            Dim ctx As String = System.Diagnostics.Process.GetCurrentProcess.MainModule.ModuleName ' get the name of the caller (client/server)
            log(g_LogLevel_BugTracing, "Context of caller: " + ctx)

            ' create project_name, full_source_path combination and throw away older files
            Dim highestFileList As New Dictionary(Of String, String)
            ' Built from the whole table before the loop, because deciding whether an add row is
            ' outdated needs every row of the batch, not just the current one.
            highestFileList = fillSourceFileListWhileConsideringOnlyHighestVersionFile(t.FieldCollectionTable)

            ' prepare for AddFiles Action from meCmdType "11" or "12" and using highestFileList from exProcToInProc
            ' for relation of project/full_source_path/target_path
            Dim addFilesList As New Dictionary(Of String, String)
            Dim versionFileOutdated As Boolean ' for ChangeFoldeRFiles

            For Each fc As XPlmComDataTypes.IFieldCollection In t.FieldCollectionTable
                Dim meCmdType As String = fc.getItemByName2("meCmdType")

                ' Reset for every row, so only rows of type 11 or 12 can carry a True flag into
                ' their actions.
                versionFileOutdated = False
                If stringEqualsIgnoreCase("11", meCmdType) Or stringEqualsIgnoreCase("12", meCmdType) Then 'sequence 11 der filecollection table + versions (SW api)
                    versionFileOutdated = IsVersionFileOutdated(highestFileList, fc)
                End If

                ' Row types are matched as exact strings; a meCmdType that matches no case is
                ' skipped without a log entry.
                Select Case meCmdType
                    Case "1" 'sequence 1 (SW-API)
                        MEvent.MenuAction(fc)
                    Case "2" 'sequence 2 -- menu action
                        MEvent.SerialNoAction(fc)
                    Case "3" 'sequence 3 (SW-API) -- delat runthrough
                        MEvent.PreLockAction(fc)
                    Case "4" 'sequence 4 (SW-API) -- delat runthrough
                        MEvent.PostLockAction(fc)
                    Case "5" 'sequence 5 (SW-API) -- delat runthrough
                        MEvent.PreUnlockAction(fc)
                    Case "6" 'sequence 6 (SW-API) -- delat runthrough
                        MEvent.PostUnlockAction(fc)
                    Case "7" 'sequence 7 (SW-API) -- delat runthrough
                        MEvent.PreUndoLockAction(fc)
                    Case "8" 'sequence 8 (SW-API) -- delat runthrough
                        MEvent.PostUndoLockAction(fc)
                    Case "9" 'sequence 9 (SW-API) -- delat runthrough
                        MEvent.PreStateAction(fc)
                    Case "10" 'sequence 10 (SW-API) -- delat runthrough
                        MEvent.PostStateAction(fc)
                    Case "11" 'sequence 11 (SW-API)
                        ' Add actions get the whole table as well as the current row, since their
                        ' work may depend on other rows of the same batch.
                        Call MEvent.PreAddAction(fc, t.FieldCollectionTable, versionFileOutdated)
                    Case "12" 'sequence 12 (SW-API)
                        ' PostAddAction receives addFilesList and may add source and target pairs
                        ' to it; those pairs drive the addFiles request after the loop.
                        Call MEvent.PostAddAction(fc, t.FieldCollectionTable, versionFileOutdated, addFilesList)
                    Case "13" 'sequence 13 (SW-API)
                        ' Mode 1 stays set for all remaining rows, since it is only restored in
                        ' the Finally; in a batch with rows 13 then 14, row 14 also runs in mode
                        ' 1.
                        errorHandlerType = 1 'writes the error message to global source object, not to register!!! Otherwise Admin client will crash in case of message popup not taken into account in PTC macro!!!
                        Call MEvent.PreDeleteAction(fc)
                    Case "14" 'sequence 14 (SW-API)
                        Call MEvent.PostDeleteAction(fc)
                    Case "15" 'sequence 15 (SW-API)
                        errorHandlerType = 1 'writes the error message to global source object, not to register!!! Otherwise Admin client will crash in case of message popup not taken into account in PTC macro!!!

                        ' The target vault name comes from the top-level field collection of
                        ' pInput, not from the row, so every rename row in a batch uses the same
                        ' value.
                        Dim targetVaultname As String = pInput.FieldCollection.getItemByName2("Vault")
                        Call MEvent.PreRenameAction(fc, targetVaultname)
                    Case "16" 'sequence 16 (SW-API)
                        Call MEvent.PostRenameAction(fc)
                    Case "17" 'sequence 17 (SW-API)
                        Call MEvent.PreShareAction(fc)
                    Case "18" 'sequence 18 (SW-API)
                        Call MEvent.PostShareAction(fc)
                    Case "19" 'sequence 19 (SW-API)
                        Call MEvent.PreCopyAction(fc)
                    Case "20" 'sequence 20 (SW-API)
                        Call MEvent.PostCopyAction(fc)
                    Case "21" 'sequence 21 (SW-API)
                        errorHandlerType = 1 'writes the error message to global source object, not to register!!! Otherwise Admin client will crash in case of message popup not taken into account in PTC macro!!!
                        ' As with renames, the target vault for moves is read from the top-level
                        ' input list, not from the row.
                        Dim targetVaultname As String = pInput.FieldCollection.getItemByName2("Vault")
                        Call MEvent.PreMoveAction(fc, targetVaultname)
                    Case "22" 'sequence 22 (SW-API)
                        Call MEvent.PostMoveAction(fc)
                    Case "23" 'sequence 23 (SW-API)
                        Call MEvent.InstallAddinAction(fc)
                    Case "24" 'sequence 24 (SW-API)
                        Call MEvent.UninstallAddinAction(fc)
                    Case "25" 'sequence 25
                        Call MEvent.PreGetAction(fc)
                    Case "26" 'sequence 26
                        Call MEvent.PostGetAction(fc)
                    Case "27" 'sequence 27
                        Call MEvent.PreAddFolderAction(fc)
                    Case "28" 'sequence 28
                        Call MEvent.PostAddFolderAction(fc)
                    Case "29" 'sequence 29
                        Call MEvent.PreDeleteFolderAction(fc)
                    Case "30" 'sequence 30
                        Call MEvent.PostDeleteFolderAction(fc)
                    Case "31" 'sequence 31
                        Call MEvent.PreRenameFolderAction(fc)
                    Case "32" 'sequence 32
                        Call MEvent.PostRenameFolderAction(fc)
                    Case "33" 'sequence 33
                        Call MEvent.PreMoveFolderAction(fc)
                    Case "34" 'sequence 34
                        Call MEvent.PostMoveFolderAction(fc)
                    Case "35" 'sequence 35
                        Call MEvent.PreCopyFolderAction(fc)
                    Case "36" 'sequence 36
                        Call MEvent.PostCopyFolderAction(fc)
                    Case "37" 'sequence 37
                        Call MEvent.CardButtonAction(fc)
                    Case "38" ' pre sequence 53 card input change!
                        Call MEvent.CardInputAction(fc)
                    Case "39" ' pre sequence 54
                        Call MEvent.CardListSrcAction(fc)
                    Case "40" 'sequence 40
                        Call MEvent.TaskSetupAction(fc)
                    Case "41" 'sequence 41
                        Call MEvent.TaskSetupButtonAction(fc)
                    Case "42" 'sequence 42
                        Call MEvent.TaskDetailsAction(fc)
                    Case "43" 'sequence 43
                        Call MEvent.TaskRunAction(fc)
                    Case "44" 'sequence 44 (PTC-SolidWorks-API) -- versionrange
                        Call MEvent.TaskLaunchAction(fc)
                    Case "45" '(SW-API)
                        Call MEvent.TaskLaunchButtonAction(fc)
                    Case "46" 'sequence 53
                        Call MEvent.PreLabelAction(fc)
                    Case "47" 'sequence 54
                        Call MEvent.PostLabelAction(fc)
                    Case "48" 'sequence 55
                        Call MEvent.PreLabelDeleteAction(fc)
                    Case "49" 'sequence 56
                        Call MEvent.PostLabelDeleteAction(fc)
                    Case "50" 'sequence 57
                        Call MEvent.PreLabelModifyAction(fc)
                    Case "51" 'sequence 58
                        Call MEvent.PostLabelModifyAction(fc)
                    Case "52" 'sequence 59
                        Call MEvent.PreLabelAddItemAction(fc)
                    Case "53" 'sequence 60
                        Call MEvent.PostLabelAddItemAction(fc)
                End Select
            Next

            ' The addFiles request is sent only when at least one pair was collected; the
            ' dictionary keys keep each source file to one entry.
            If (addFilesList.Count > 0) Then
                Dim res As XPlmComDataTypes.IXPlmDocument = Nothing
                Dim pdoc1 As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                ' The request template is read from transactionXmlFile under addFiles; if it
                ' cannot be loaded the call ends here and the collected pairs are not sent.
                pdoc1.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "addFiles", Nothing)
                If pdoc1.ParameterList Is Nothing Then
                    Exit Sub
                End If
                Dim pCurr As XPlmComDataTypes.CXPlmDocument
                Dim item As KeyValuePair(Of String, String)
                For Each item In addFilesList
                    Dim filename As String = item.Key
                    Dim targetfile As String = item.Value
                    pCurr = New CXPlmDocument
                    pCurr.ParameterList = New XPlmComDataTypes.CParameterList
                    pCurr.ParameterList.FieldCollection = New XPlmComDataTypes.CFieldCollection
                    pCurr.ParameterList.FieldCollection.AddField("ModelFullName", filename)
                    ' The target is split into folder and file name: a target of D:\v\p\x.dat
                    ' gives TargetPath D:\v\p and NewName x.dat, while ModelFullName keeps the
                    ' source path.
                    pCurr.ParameterList.FieldCollection.AddField("TargetPath", Path.GetDirectoryName(targetfile))
                    pCurr.ParameterList.FieldCollection.AddField("NewName", Path.GetFileName(targetfile))
                    If (pdoc1.Children Is Nothing) Then
                        pdoc1.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                    End If
                    pdoc1.Children.Add(pCurr)
                Next
                ' All collected files go out in a single InvokeMethod call, and the returned
                ' document is only written to the log at level 7.
                res = xplmPLM.InvokeMethod(pdoc1)
                log(7, "OUTPUT of Add Files:")
                log(7, res)
            End If
            Exit Sub
        Catch ex As Exception
            errorhandler(ex)
            ' In mode 1 the shared errorMessage, not ex.Message, is copied to the global source
            ' after errorhandler has run.
            If errorHandlerType = 1 Then setErrorMessageToGlobalSource(errorMessage)
            Exit Sub
        Finally
            errorHandlerType = handlerType
            logEnd()
        End Try
    End Sub
End Class
