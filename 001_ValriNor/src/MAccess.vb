' Implements the check-in, check-out and undo-check-out commands for the model open in the CAD
' session, plus the two lock tests they rely on. Each command picks its model from the first
' selected component, or else from the active document, and calls connect for that file. It then
' sends a two-level transaction to xplmPLM.InvokeMethod: a head document built from a named
' section of transactionXmlFile, with one child document built for the model. Check-out and
' undo-check-out first fetch the document's details, then use isCheckedOutByUser and isCheckedOut
' to decide whether to act. The commands catch their own errors and return False, while the lock
' tests log and rethrow.
Imports System.Windows.Forms
Imports XPlmComDataTypes
Imports XPlmCreoParametricConnector

Module MAccess

    ''' <summary>
    ''' Checks in the selected component, else modelFullname, else the active document, so a
    ''' selection always overrides the argument. Returns True once the transaction is sent, and also
    ''' when it is skipped for lack of a head document. Returns False when the file is missing or in
    ''' no vault, connect or save fails, a parameter list cannot be built, or an exception occurs.
    ''' The transaction output is only logged, never inspected.
    ''' </summary>
    Public Function Checkin(Optional ByVal modelFullname As String = "", Optional ByVal doSaveOnDisk As Boolean = True) As Boolean
        Checkin = False
        Try
            logStart()

            ' Cleared on every call so a configuration name from an earlier check-in does not
            ' carry over; it is set again below only for configuration members.
            CurrentConfigurationFileName = ""

            ' Starts as Nothing and is handed to save; the transaction below is sent only if it is
            ' set afterwards.
            Dim headDoc As IXPlmDocument = Nothing

            Dim xplmDocs As IXPlmDocumentCollection = xplmCAD.GetSelectedComponents

            If xplmDocs Is Nothing OrElse xplmDocs.Count < 1 Then

                ' Only a blank or whitespace-only argument is replaced by the active document.
                If modelFullname.Trim.Length = 0 Then
                    modelFullname = xplmCAD.GetActiveDocument
                End If
            Else
                modelFullname = xplmDocs(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            If String.IsNullOrEmpty(modelFullname) Then
                Exit Function
            End If

            ' Kept before the variant step rewrites modelFullname, so the CAD window is
            ' reactivated with the name the command started from.
            Dim initialDocument As String = modelFullname

            Dim filterTraverse As CTraverseOptions
            filterTraverse = New CTraverseOptions()
            PrepareCustomPropertiesTraverseFilter(filterTraverse)

            Dim xplmDoc As IXPlmDocument = xplmCAD.GetDocument(modelFullname, filterTraverse)

            'get configuration specific data from document
            If GetBoolFromStringVal(xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelMember")) = True Then

                Dim configName As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelMemberGenericName")
                ' The generic name is appended directly to ModelPath with no separator added here.
                CurrentConfigurationFileName = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelPath") & configName

            End If

            'adapt model full name to model full name with current variant after checkin
            adaptModelFullNameForVariants(xplmDoc)

            'not superflous; already step up to variant name
            modelFullname = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            log(3, "Checkin of " & modelFullname)

            ' A file that is missing on disk or belongs to no vault ends the command with False
            ' after reactivating the window. A failed connect below also returns False, but
            ' without reactivating the window.
            If Not System.IO.File.Exists(modelFullname) OrElse Not doesFileBelongToAnyVault(modelFullname) Then

                ActivateCreoParametricWindow(initialDocument)
                Exit Function
            End If

            If Not connect(modelFullname) Then
                Return False
            End If

            ' A failed save aborts the command before anything is sent to the PLM side.
            If Not save(modelFullname, headDoc, doSaveOnDisk) Then
                ActivateCreoParametricWindow(initialDocument)
                Return False
            End If

            If headDoc IsNot Nothing Then

                Dim documentAttachList As CXPlmDocument
                documentAttachList = New CXPlmDocument
                ' The head document's parameters come from the "checkinFiles" section with no
                ' source document, while the child's come from "checkinFile" filled from headDoc.
                ' If either is missing, the command returns False without reactivating the window.
                documentAttachList.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkinFiles", Nothing)
                If documentAttachList.ParameterList Is Nothing Then
                    Return False
                End If
                log(3, "HEADDOCUMENT")
                log(3, documentAttachList)

                Dim childDoc As CXPlmDocument
                childDoc = New CXPlmDocument
                childDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkinFile", headDoc)
                If childDoc.ParameterList Is Nothing Then
                    Return False
                End If

                log(3, "CHILDDOCUMENT")
                log(3, childDoc)

                If documentAttachList.Children Is Nothing Then
                    documentAttachList.Children = New CXPlmDocumentCollection
                End If

                ' The child is the only entry under the head, so each call sends exactly one root
                ' document.
                documentAttachList.Children.Add(childDoc)
                Dim output As IXPlmDocument = xplmPLM.InvokeMethod(documentAttachList)

                log(3, "OUTPUT")
                log(3, output)

            Else
                ' Still falls through to return True, so callers cannot tell this case from a sent
                ' check-in.
                log(3, "Root document for checkin is nothing after save!")
            End If

            ActivateCreoParametricWindow(initialDocument)

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Checks out the first selected component, or the active document when nothing is selected.
    ''' Returns True when the transaction ran, when the file is unknown to the PLM side, or when it
    ''' is already checked out by this user. Returns False when another user holds the lock, the
    ''' file is not in a vault, connect fails, a parameter list is missing, or an exception occurs.
    ''' </summary>
    Public Function Checkout() As Boolean
        Checkout = False
        Try
            logStart()
            Dim documentAttachList As IXPlmDocument, output As IXPlmDocument
            Dim modelName = String.Empty

            Dim xplmDocs As IXPlmDocumentCollection = xplmCAD.GetSelectedComponents

            If xplmDocs Is Nothing OrElse xplmDocs.Count < 1 Then
                modelName = xplmCAD.GetActiveDocument
            Else
                modelName = xplmDocs(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim xplmDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(modelName)

            If xplmDoc Is Nothing Then
                log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
                ActivateCreoParametricWindow(modelName)
                Exit Function
            End If

            Dim name As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")

            If Not connect(xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
                Return False
            End If

            log(3, "Checkout of " & modelName)

            Dim docs As CXPlmDocumentCollection = New CXPlmDocumentCollection
            docs.Add(xplmDoc)
            ' Details are fetched through the bulk call using a one-item collection; the state
            ' checks that follow read fields of this same xplmDoc.
            getFileDetailsBulk(docs)

            If isPlmUnknown(xplmDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), name), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelName)
                Return True
            End If

            ' This test must come before isCheckedOut, because isCheckedOut is true for any lock
            ' holder, including the current user.
            If isCheckedOutByUser(xplmDoc) Then
                log(3, String.Format("{0} already checked out by you", name))
                ActivateCreoParametricWindow(modelName)
                Return True
            End If

            If isCheckedOut(xplmDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0091", "PDMP"), name), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelName)
                Return False
            End If

            documentAttachList = New CXPlmDocument
            documentAttachList.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkoutFiles", Nothing)
            If documentAttachList.ParameterList Is Nothing Then
                Return False
            End If
            log(3, "HEADDOCUMENT")
            log(3, documentAttachList)

            Dim childDoc As IXPlmDocument
            childDoc = New CXPlmDocument
            childDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkoutFile", xplmDoc)
            If childDoc.ParameterList Is Nothing Then
                Return False
            End If
            log(3, "CHILDDOCUMENT")
            log(3, childDoc)

            If documentAttachList.Children Is Nothing Then
                documentAttachList.Children = New CXPlmDocumentCollection
            End If

            documentAttachList.Children.Add(childDoc)

            output = xplmPLM.InvokeMethod(documentAttachList)

            log(3, "OUTPUT")
            log(3, output)

            ' Only the first child of the response is examined; if it has no parameter list, the
            ' failure report is skipped and the command still returns True.
            If Not output Is Nothing AndAlso Not output.Children Is Nothing AndAlso Not output.Children.Item(1) Is Nothing AndAlso Not output.Children.Item(1).ParameterList Is Nothing Then

                Dim table As ITable = output.Children.Item(1).ParameterList.getTable("Egflf_GetFailed")

                If Not table Is Nothing Then
                    If Not table.FieldCollectionTable Is Nothing AndAlso table.FieldCollectionTable.Count > 0 Then
                        Dim strFailedFiles As String = ""

                        Dim amount As Integer = 0

                        With table.FieldCollectionTable
                            Dim count As Integer = .Count
                            For Each row As IFieldCollection In table.FieldCollectionTable
                                Dim nameFailed = row.getItemByName2("ModelFullName")
                                amount = amount + 1
                                ' At most 50 failed names are listed; on the 51st row the count of
                                ' remaining rows replaces the rest. Example: 73 failed rows show
                                ' 50 names, then the PDMP0116 message formatted with 23.
                                If amount > 50 Then
                                    strFailedFiles = strFailedFiles & String.Format(xplmApp.GetMessage("PDMP0116"), (count - 50).ToString) & System.Environment.NewLine
                                    Exit For
                                End If
                                strFailedFiles = strFailedFiles & nameFailed & System.Environment.NewLine
                            Next


                        End With

                        ' All failures are reported in one dialog, but the function still returns
                        ' True.
                        ShowMessageBox(xplmApp.GetMessage("PDMP0118") & System.Environment.NewLine & strFailedFiles, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Stop, DialogResult.OK)

                    End If
                End If
            End If

            ActivateCreoParametricWindow(modelName)

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Undoes the current user's check-out of the first selected component or the active document.
    ''' It then fetches the latest version of any files named in the response and reloads the model
    ''' in the CAD session. Returns True also when nothing was done because the file is unknown, not
    ''' checked out by this user, or opened more than once in the session.
    ''' </summary>
    Public Function UndoCheckout() As Boolean
        UndoCheckout = False
        Try
            logStart()
            Dim documentAttachList As IXPlmDocument, output As IXPlmDocument
            Dim modelName = String.Empty

            Dim xplmDocs As IXPlmDocumentCollection = xplmCAD.GetSelectedComponents

            If xplmDocs Is Nothing OrElse xplmDocs.Count < 1 Then
                modelName = xplmCAD.GetActiveDocument
            Else
                modelName = xplmDocs(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim xplmDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(modelName)

            If xplmDoc Is Nothing Then
                log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
                ActivateCreoParametricWindow(modelName)
                Exit Function
            End If

            Dim ModelFullName As String = xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If Not connect(ModelFullName) Then
                Return False
            End If

            log(3, "Undo Checkout of " & ModelFullName)

            Dim docs As CXPlmDocumentCollection = New CXPlmDocumentCollection
            docs.Add(xplmDoc)
            getFileDetailsBulk(docs)

            If isPlmUnknown(xplmDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelName)
                Return True
            End If

            If Not isCheckedOutByUser(xplmDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0042", "PDMP"), xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelName)
                Return True
            End If

            ' While the object is open more than once in the session, the undo is refused and the
            ' user is informed instead.
            If objectIsOpenedMulitpleTimesInSession(xplmDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0089", "PDMP"), xplmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelName)
                Return True
            End If

            documentAttachList = New CXPlmDocument
            documentAttachList.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "undoCheckoutFiles", Nothing)
            If documentAttachList.ParameterList Is Nothing Then
                Return False
            End If
            log(3, "HEADDOCUMENT")
            log(3, documentAttachList)

            Dim childDoc As IXPlmDocument
            childDoc = New CXPlmDocument
            childDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "undoCheckoutFile", xplmDoc)
            If childDoc.ParameterList Is Nothing Then
                Return False
            End If

            log(3, "CHILDDOCUMENT")
            log(3, childDoc)

            If documentAttachList.Children Is Nothing Then
                documentAttachList.Children = New CXPlmDocumentCollection
            End If

            documentAttachList.Children.Add(childDoc)

            output = xplmPLM.InvokeMethod(documentAttachList)

            log(3, "OUTPUT")
            log(3, output)

            ' The null-conditional chain yields Nothing at the first missing link instead of
            ' throwing; this failure path also skips the reload at the end.
            Dim tableCollection As ITableCollection = output?.Children?(1)?.ParameterList?.TableCollection
            ' A response without a child, a parameter list or tables is treated as a failed undo.
            If tableCollection Is Nothing OrElse tableCollection.Count = 0 Then
                Return False
            End If

            ' Each row of this table names a file whose latest version is fetched. Each row
            ' becomes a bare document carrying only ModelFullName, and rows with an empty name are
            ' skipped.
            Dim tableUndoCheckedOut As ITable = output.Children(1).ParameterList.TableCollection.getItemByName("Euflf_GetUndoLocked")
            If Not tableUndoCheckedOut Is Nothing AndAlso tableUndoCheckedOut.FieldCollectionTable.Count > 0 Then
                Dim oList As CXPlmDocumentCollection = New CXPlmDocumentCollection()
                For Each row As IFieldCollection In tableUndoCheckedOut.FieldCollectionTable
                    Dim nameCurrent As String = row.getItemByName2("ModelFullName")
                    If Not String.IsNullOrEmpty(nameCurrent) Then
                        Dim oSubD As IXPlmDocument = New CXPlmDocument()
                        oSubD.ParameterList = New CParameterList()
                        oSubD.ParameterList.FieldCollection.AddField("ModelFullName", nameCurrent)
                        oList.Add(oSubD)
                    End If
                Next

                ' The fetch result is only logged; the reload below runs either way.
                If getFilesInLocalCache(oList) Then
                    log(3, "Retrieving latest version was successful!")
                Else
                    log(3, "Retrieving latest version failed!")
                End If
            End If

            ' Receives both the vault document and the name the command started from.
            ReloadFileInCreoAsyn(xplmDoc, modelName)

            Return True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' True exactly when aDoc has a non-empty mbsLockUser field, whoever holds the lock; a Nothing
    ''' document gives False. Errors are logged and rethrown, so the calling command's Catch handles
    ''' them.
    ''' </summary>
    Public Function isCheckedOut(ByVal aDoc As IXPlmDocument) As Boolean
        isCheckedOut = False

        Try
            logStart(g_LogLevel_BugTracing)

            If Not aDoc Is Nothing Then
                If Not String.IsNullOrEmpty(aDoc.ParameterList.FieldCollection.getItemByName2("mbsLockUser")) Then
                    isCheckedOut = True
                End If
            End If
            If isCheckedOut Then
                log(g_LogLevel_BugTracing, "Object is checked out!")
            Else
                log(g_LogLevel_BugTracing, "Object is not checked out!")
            End If

        Catch ex As Exception
            errorhandler(ex)
            Throw
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the lock on aDoc belongs to the current session. It builds a name from the
    ''' lock's computer, user and path, then tests whether that name starts with the current session
    ''' name. It tries getCurrentSessionName first, then getCurrentSessionNameWithFullName. A
    ''' Nothing document gives False; errors are logged and rethrown.
    ''' </summary>
    Public Function isCheckedOutByUser(ByVal aDoc As IXPlmDocument) As Boolean
        isCheckedOutByUser = False

        Try
            logStart(g_LogLevel_BugTracing)

            If Not aDoc Is Nothing Then
                With aDoc.ParameterList.FieldCollection

                    Dim computer As String = .getItemByName2("mbsLockComputer")
                    Dim user As String = .getItemByName2("mbsLockUser")
                    Dim path As String = .getItemByName2("mbsLockPath")

                    Dim lockSource As String = buildSessionName(computer, user, path)

                    Dim sessionName As String = getCurrentSessionName()
                    ' The last character is dropped before the prefix test, so the comparison
                    ' ignores it. For example, a session name "ABCD" becomes "ABC" and matches a
                    ' lock source starting "abc". A one-character name is kept whole.
                    If Not String.IsNullOrEmpty(sessionName) AndAlso sessionName.Length > 1 Then
                        sessionName = sessionName.Remove(sessionName.Length - 1)
                    End If

                    ' StartsWith with ignoreCase True and culture Nothing compares
                    ' case-insensitively under the current culture.
                    If Not String.IsNullOrEmpty(sessionName) AndAlso lockSource.StartsWith(sessionName, True, Nothing) Then
                        isCheckedOutByUser = True
                    Else

                        'PDMP3-978 { 09.04.2020

                        sessionName = getCurrentSessionNameWithFullName()
                        ' The full-name form of the session name gets the same last-character
                        ' trimming and prefix test as above.
                        If Not String.IsNullOrEmpty(sessionName) AndAlso sessionName.Length > 1 Then
                            sessionName = sessionName.Remove(sessionName.Length - 1)
                        End If

                        If Not String.IsNullOrEmpty(sessionName) AndAlso lockSource.StartsWith(sessionName, True, Nothing) Then
                            isCheckedOutByUser = True
                        Else
                            isCheckedOutByUser = False
                        End If

                        'PDMP3-978 }
                    End If

                End With

                If isCheckedOutByUser Then
                    log(g_LogLevel_BugTracing, "Object is checked out by current user!")
                Else
                    log(g_LogLevel_BugTracing, "Object is not checked out by current user!")
                End If

            End If

        Catch ex As Exception
            errorhandler(ex)
            Throw
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

End Module
