Imports System.Windows.Forms
Imports XPlmComDataTypes


Module MRename
    Public Function Rename() As Boolean
        Dim result As Boolean = False
        Dim resetGlobalServicesProp As Boolean = True
        Try
            ' get the objects that has been selected in creo parametric before the add-in dialog is opened
            Dim selectedCADDocuments As XPlmComDataTypes.IXPlmDocumentCollection = Nothing
            logStart(3)

            Dim modelFullName As String = String.Empty

            ' Properties is created only when absent, and the Finally block uses
            ' resetGlobalServicesProp to undo exactly this.
            If xplmGlobalService.Properties Is Nothing Then
                resetGlobalServicesProp = False
                xplmGlobalService.Properties = New XPlmComDataTypes.CFieldCollection
            End If

            ' InRename stays "true" for the whole run, including the dialogs and vault calls
            ' below.
            xplmGlobalService.Properties.AddField("InRename", "true")
            Dim newIXPlmDocument As XPlmComDataTypes.IXPlmDocument

            'Get selected components
            selectedCADDocuments = xplmCAD.GetSelectedComponents

            'Get ModelFullName
            If selectedCADDocuments Is Nothing OrElse selectedCADDocuments.Count < 1 Then
                modelFullName = xplmCAD.GetActiveDocument()
            Else
                ' Only the first selected component is used. With no selection, the active
                ' document is taken instead.
                modelFullName = selectedCADDocuments(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim activeDocument As XPlmComDataTypes.IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(modelFullName)
            If activeDocument Is Nothing Then
                log(3, "No active document or file not stored in SOLIDWORKS PDMP.")
                ActivateCreoParametricWindow(modelFullName)
                Return False
            End If

            Dim activeDocWasActivated As Boolean

            Dim modelMember As String = activeDocument.ParameterList.FieldCollection.getItemByName2("ModelMember")
            ' Only the exact value "1" sets the flag. An empty, missing or any other value leaves
            ' it False.
            If Not String.IsNullOrEmpty(modelMember) AndAlso modelMember.Equals("1") Then
                activeDocWasActivated = True
            End If

            Dim currentModelFullName As String = activeDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If Not connect(currentModelFullName) Then
                result = False
                Return False
            End If

            If Not hasRights(currentModelFullName, "EdmRight_Rename") Then
                ShowMessageBox(xplmApp.GetMessage("PDMP0117"), xplmApp.GetMessage("PDMP0105"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                ActivateCreoParametricWindow(modelFullName)
                Return False
            End If

            Dim lXPmDocCollection As IXPlmDocumentCollection = New CXPlmDocumentCollection
            lXPmDocCollection.Add(activeDocument)
            ' Details are fetched for the active document alone, ahead of the unknown and lock
            ' checks below.
            getFileDetailsBulk(lXPmDocCollection)

            If isPlmUnknown(activeDocument) Then
                ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), activeDocument.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelFullName)
                result = False
                Return False
            End If

            ' A checkout by the current user is allowed. Only a lock held by someone else stops
            ' the rename here.
            If isCheckedOut(activeDocument) AndAlso Not isCheckedOutByUser(activeDocument) Then
                ShowMessageBox(String.Format(GetResourceText("0091", "PDMP"), activeDocument.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(modelFullName)
                result = False
                Return False
            End If

            ' get the folder of the current model
            Dim currentModelname1 As String = xplmUtilities.GetPathByFullname(currentModelFullName)

            Dim form As New RenameInputUI

            Dim currentModelName As String = activeDocument.ParameterList.FieldCollection.getItemByName2("ModelName")
            form.TextBox_ModelName.Text = currentModelName

            ' Cancelling the dialog ends the run before any vault or CAD change.
            If form.ShowDialog <> DialogResult.OK Then
                ActivateCreoParametricWindow(modelFullName)
                Return False
            End If

            ' get the desired model name the user entered in the dialog
            Dim newModelname1 As String = form.TextBox_ModelName.Text

            ' Names that differ only in case count as unchanged and end the rename.
            If stringEqualsIgnoreCase(newModelname1, currentModelName) Then
                ActivateCreoParametricWindow(modelFullName)
                Return False
            End If

            Dim whereUsedDocumentCollection As IXPlmDocumentCollection = GetWhereUsed(currentModelFullName)

            If whereUsedDocumentCollection IsNot Nothing AndAlso whereUsedDocumentCollection.Count > 0 Then
                log(4, "Selected object is used within " & whereUsedDocumentCollection.Count.ToString & " parent objects.")
            Else
                log(4, "Selected object is not used within any parent object.")
            End If

            Dim filteredParent As XPlmComDataTypes.IXPlmDocumentCollection = Nothing

            ' The where-used result is filtered only when it has entries. Otherwise filteredParent
            ' stays Nothing and every parent step below is skipped.
            If whereUsedDocumentCollection IsNot Nothing AndAlso whereUsedDocumentCollection.Count > 0 Then
                filteredParent = filterParentsThatHoldTheRenamedObjectInOldVersionOnly(whereUsedDocumentCollection)
            End If

            If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 Then
                log(4, "Selected object is used in the newest version within " & whereUsedDocumentCollection.Count.ToString & " parent objects.")
            Else
                log(4, "Selected object is not used in the newest version within any parent object.")
            End If

            ' if one of the parent objects is checked out by another user an error message must be shown and the process is ended.
            If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 Then
                Dim message As String = ""

                Dim iCmax As Integer = 0

                For Each oCDoc As IXPlmDocument In filteredParent
                    iCmax += 1
                    Dim path As String = oCDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    ' The list shows at most 50 paths. On the 51st parent, a single PDMP0116 line
                    ' with the remaining count is added instead. For example, 120 parents give 50
                    ' paths and one line with 70.
                    If iCmax > 50 Then
                        message += String.Format(xplmApp.GetMessage("PDMP0116"), (filteredParent.Count - 50).ToString) & Environment.NewLine
                        Exit For
                    Else
                        message += path & Environment.NewLine
                    End If
                Next

                ' Check if at least on parent is checked out by another user.
                For Each xdoc As IXPlmDocument In filteredParent
                    ' Any parent locked by another user ends the rename before anything is checked
                    ' out. Only the first such parent is named in the message.
                    If isCheckedOutBySomeoneElse(xdoc) Then
                        Dim path As String = xdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                        ShowMessageBox(String.Format(xplmApp.GetMessage("PDMP0110"), filteredParent.Count.ToString) & Environment.NewLine & message & Environment.NewLine & String.Format(xplmApp.GetMessage("PDMP0111"), path), xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                        ActivateCreoParametricWindow(modelFullName)
                        Return False
                    End If
                Next

                Dim nParentList As New List(Of String)

                For Each xdoc As IXPlmDocument In filteredParent
                    ' Parents already checked out by the current user are collected so the user
                    ' can confirm working on them before the checkout.
                    If (isCheckedOutByCurrentUser(xdoc)) Then
                        Dim path As String = xdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        nParentList.Add(path)
                    End If
                Next

                If nParentList.Count > 0 Then

                    Dim nParentMessage As String = ""
                    For Each just_string As String In nParentList
                        nParentMessage = nParentMessage & just_string & Environment.NewLine
                    Next

                    If Not ShowMessageBox(xplmApp.GetMessage("PDMP0114") & Environment.NewLine & nParentMessage & Environment.NewLine & xplmApp.GetMessage("PDMP0112"), xplmApp.GetMessage("PDMP0105"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, DialogResult.OK) = DialogResult.Yes Then
                        ActivateCreoParametricWindow(modelFullName)
                        Return False
                    End If
                End If

                If doThresholdCheck(filteredParent, message) Then
                    ActivateCreoParametricWindow(modelFullName)
                    Return False
                End If

                ' if the process is not ended all parent objects need to be checked out
                Dim errormessage As String = checkoutAllParents(filteredParent)
                ' Checkout runs only after every check and confirmation above, so an abort before
                ' this point leaves no parent checked out by this run.
                If Not String.IsNullOrEmpty(errormessage) Then
                    ShowMessageBox(errormessage, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                    ActivateCreoParametricWindow(modelFullName)
                    Return False
                End If

                ' From here on, selectedCADDocuments no longer holds the CAD selection but the
                ' returned parents, which are the same collection as filteredParent. The local
                ' save loop further down relies on this.
                selectedCADDocuments = retrieveObjectsToLoad(filteredParent)

                ' At least one parent file is checked out and must be reloaded
                If selectedCADDocuments IsNot Nothing AndAlso selectedCADDocuments.Count > 0 Then
                    ' Each parent is loaded silently, so the session holds the checked-out files
                    ' before the model is renamed.
                    For Each xdoc As IXPlmDocument In selectedCADDocuments
                        Dim path As String = xdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        xplmCAD.Load(path, SixplmCadSilentOption_eXPL_CAD_OPTION_LOAD_LATEST_ASSUMING_SILENTLOAD.eXPL_CAD_OPTION_SILENT_LOAD)
                    Next
                End If
            End If

            ' The vault rename runs before the CAD rename. The dialog value is passed as the new
            ' name, not as a path.
            newIXPlmDocument = RenameInSolidWorksPDM(currentModelFullName, newModelname1)

            ' Renamed files are also included in the HD.Children of newIXPlmDocument

            If Not newIXPlmDocument Is Nothing AndAlso Not newIXPlmDocument.Children Is Nothing Then
                Dim childs As XPlmComDataTypes.IXPlmDocumentCollection = newIXPlmDocument.Children
                For Each child As XPlmComDataTypes.IXPlmDocument In childs
                    ' getItemByName can return Nothing, and a missing or empty errormessage counts
                    ' as no error. Any non-empty message stops the run before the CAD session is
                    ' renamed; the parents checked out above are checked in again unchanged.
                    Dim errorMessage As XPlmComDataTypes.IField = child.ParameterList.FieldCollection.getItemByName("errormessage")
                    If errorMessage IsNot Nothing Then
                        Dim errorMessageText As String = errorMessage.StringValue
                        If Not String.IsNullOrEmpty(errorMessageText) Then
                            ShowMessageBox(errorMessageText, xplmApp.GetMessage("PDMP0105"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                            If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 Then checkinAllParents(filteredParent)
                            ActivateCreoParametricWindow(modelFullName)
                            Return False
                        End If
                    End If
                Next
            End If

            ' A failed CAD rename was reported by errorhandler inside the call. The run ends there,
            ' and the parents checked out above are checked in again unchanged.
            If Not RenameInCreoParametric(currentModelFullName, currentModelname1, newModelname1) Then
                If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 Then checkinAllParents(filteredParent)
                ActivateCreoParametricWindow(modelFullName)
                Return False
            End If

            ' This runs only when parents were checked out and reloaded above, so
            ' selectedCADDocuments holds those parents and not the original selection.
            If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 AndAlso selectedCADDocuments IsNot Nothing AndAlso selectedCADDocuments.Count > 0 Then
                For Each file As IXPlmDocument In selectedCADDocuments
                    ' The renamed file did not exist in the workspace before the rename.
                    ' Therefore, the renamed model must be saved locally if there are
                    ' parent objects that must be saved additionaly.
                    Dim filePath As String = file.ParameterList.FieldCollection.getItemByName2("ModelFullName")

                    CreoLocalSave(filePath)

                    'If the file is not writeable (ReadOnly), the creoversions can not be removed.
                    'Therefore, the file must be writeable before localautoverions can be called.
                    Dim makeFileWritable As Boolean = False
                    ' When FileAccess with mode 6 reports False, read-only is cleared before
                    ' ArrangeModelFullNameVersionToModelFullName works on the file.
                    If Not xplmUtilities.FileAccess(filePath, 6) Then
                        Dim fInfo As New System.IO.FileInfo(filePath)
                        fInfo.IsReadOnly = False
                        makeFileWritable = True
                    End If

                    ' The version name is read after the local save, so it comes from the model as
                    ' just saved.
                    Dim modelFullNameVersion As String = xplmCAD.GetDocument(filePath, Nothing).ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")
                    ArrangeModelFullNameVersionToModelFullName(modelFullNameVersion, filePath)

                    ' Read-only is restored only where this loop cleared it. Files that were
                    ' writable before stay writable.
                    If makeFileWritable Then
                        Dim fInfo As New System.IO.FileInfo(filePath)
                        fInfo.IsReadOnly = True
                    End If

                    EliminateCreoVersionFiles(filePath, True)
                Next
            End If

            ' This is the same folder and name combination used inside RenameInCreoParametric, so
            ' it points to the file the CAD rename produced.
            Dim newPath As String = System.IO.Path.Combine(currentModelname1, newModelname1)

            ' The renamed model is checked in before the parents. Its errors are shown inside the
            ' call.
            checkOutAndCheckInRenamedObject(newPath)

            ' After we changed all files, we check in all parents.
            If filteredParent IsNot Nothing AndAlso filteredParent.Count > 0 Then

                Dim errormessage As String = checkinAllParents(filteredParent)

                If Not String.IsNullOrEmpty(errormessage) Then
                    ShowMessageBox(errormessage, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                    Return False
                End If
            End If

            ' With ModelMember "1", the window under the original full name is activated;
            ' otherwise the window of the renamed model is.
            If activeDocWasActivated Then
                ActivateCreoParametricWindow(modelFullName)
            Else
                ActivateCreoParametricWindow(newPath)
            End If

            result = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            ' The flag is False only when Properties was Nothing on entry and had to be created.
            ' In that case the whole collection is dropped again; otherwise only the InRename
            ' field is removed. Finally also runs on every early Return above, so InRename never
            ' outlives the call.
            If resetGlobalServicesProp Then
                xplmGlobalService.Properties.RemoveByName("InRename")
            Else
                xplmGlobalService.Properties = Nothing
            End If

            logEnd()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Keeps only parents whose VersionLocal and VersionRef are both set and equal, ignoring case.
    ''' Parents lacking either value or a field collection are dropped, so Rename neither checks
    ''' them out, reloads them nor checks them in.
    ''' </summary>
    Private Function filterParentsThatHoldTheRenamedObjectInOldVersionOnly(ByVal allParentObjects As IXPlmDocumentCollection) As IXPlmDocumentCollection

        Dim results As IXPlmDocumentCollection = New CXPlmDocumentCollection()

        For Each oCDoc As XPlmComDataTypes.IXPlmDocument In allParentObjects

            If oCDoc.ParameterList IsNot Nothing AndAlso oCDoc.ParameterList.FieldCollection IsNot Nothing Then
                Dim lversionLocal As String = oCDoc.ParameterList.FieldCollection.getItemByName2("VersionLocal")
                Dim lversionRef As String = oCDoc.ParameterList.FieldCollection.getItemByName2("VersionRef")

                If Not String.IsNullOrEmpty(lversionLocal) AndAlso Not String.IsNullOrEmpty(lversionRef) Then

                    ' For example, VersionLocal "3" with VersionRef "3" keeps the parent, while
                    ' "3" with "2" drops it.
                    If stringEqualsIgnoreCase(lversionLocal, lversionRef) Then
                        results.Add(oCDoc)
                    End If
                End If

            End If

        Next

        Return results

    End Function

    ''' <summary>
    ''' Returns True when the rename must end, which happens when the parent count is strictly above
    ''' ThresholdNumberOfWhereUsedFiles and the user does not answer Yes.
    ''' </summary>
    Private Function doThresholdCheck(ByVal parentObjects As IXPlmDocumentCollection, ByVal whereUsedList As String) As Boolean
        Dim maxCountString As String = GetXPlmProperty("ThresholdNumberOfWhereUsedFiles", False)
        ' Integer.MaxValue means no limit. It stays in place when the property is empty or not a
        ' valid Int32, because the conversion error is swallowed.
        Dim maxCount As Integer = Integer.MaxValue

        If Not String.IsNullOrEmpty(maxCountString) Then
            Try
                maxCount = Convert.ToInt32(maxCountString)
            Catch ex As Exception
            End Try
        End If


        ' For example, with a threshold of 10, the user is asked for 11 parents but not for 10.
        If parentObjects.Count > maxCount Then
            If ShowMessageBox(String.Format(xplmApp.GetMessage("PDMP0110"), parentObjects.Count.ToString) & Environment.NewLine & whereUsedList & Environment.NewLine & xplmApp.GetMessage("PDMP0112"),
                              xplmApp.GetMessage("PDMP0105"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, DialogResult.OK) <> DialogResult.Yes Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Wraps checkoutObjects so any exception becomes the returned message. An empty string means
    ''' success.
    ''' </summary>
    Private Function checkoutAllParents(ByVal parentObjects As IXPlmDocumentCollection) As String

        '-- Activates the start method and when leaving the method deactivates it again.
        Try
            logStart(7)

            ' checkoutObjects can throw exceptions
            Return checkoutObjects(parentObjects)
        Catch ex As Exception
            Return ex.Message
        Finally
            logEnd(7)
        End Try

    End Function

    ''' <summary>
    ''' Sends one checkoutFiles transaction holding one checkoutFile child per document. Nothing or
    ''' an empty collection sends nothing and returns an empty string.
    ''' </summary>
    Private Function checkoutObjects(ByVal parentObjects As IXPlmDocumentCollection) As String
        Dim errormessage As String = ""

        Try
            logStart(7)

            ' check all preconditions

            ' if this method is called from the Checkin action, there are already transaction.xml confiruation for this object available.
            ' It does not make sense to show the messages if the object is changed after the Creo dialog box is closed.
            ' So, the default value of ShowDlg must overwrite to False if the default value is TRUE

            If parentObjects IsNot Nothing AndAlso parentObjects.Count > 0 Then

                ' Encapsulate documents into a checkoutFiles document.
                Dim headdocument As IXPlmDocument = New CXPlmDocument
                ' The ParameterList contains the name of the method (you want to invoke) to be passed to the PLMSolidWorks.
                ' The method name is an XML document holding the contens of the tag ActionName defined in transactions.xml.
                ' The XML document will be sent to the SOLIDWORKS PDMP together with the Child Documents
                headdocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkoutFiles", Nothing)

                ' check the preconditions
                If headdocument.ParameterList Is Nothing Then
                    errormessage = String.Format(xplmApp.GetMessage("R236"), "checkoutFiles")
                    Return errormessage
                End If

                ' ShowDlg is forced to false for this checkout, and the field is added when the
                ' action does not define it.
                If headdocument.ParameterList.FieldCollection IsNot Nothing Then
                    Dim ower As IField = headdocument.ParameterList.FieldCollection.getItemByName("ShowDlg")
                    If ower Is Nothing Then
                        headdocument.ParameterList.FieldCollection.AddField("ShowDlg", "false")
                    Else
                        ower.Value = "false"
                    End If
                End If

                log(3, "HEADDOCUMENT of checkoutFiles")
                log(3, headdocument)

                '-- Definition of the Child Documents
                For Each olDocument As IXPlmDocument In parentObjects

                    ' Encapsulate selected document into checkoutFile documents.
                    Dim childDocument As IXPlmDocument = New CXPlmDocument
                    ' The ParameterList contains the name of the method (you want to invoke) to be passed to the PLMSolidWorks.
                    ' The method name is an XML document holding the contens of the tag ActionName defined in transactions.xml.
                    ' The XML document will be sent to the SOLIDWORKS PDMP together with the Child Documents
                    childDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkoutFile", olDocument)

                    ' check the preconditions
                    If childDocument.ParameterList Is Nothing Then
                        ' A missing child parameter list returns before InvokeMethod, so no
                        ' partial transaction is sent.
                        errormessage = String.Format(xplmApp.GetMessage("R236"), "checkoutFile")
                        Return errormessage
                    End If

                    ' add the new document to the header document.

                    If headdocument.Children Is Nothing Then
                        headdocument.Children = New CXPlmDocumentCollection
                    End If

                    headdocument.Children.Add(childDocument)


                Next
                log(3, "CHILDDOCUMENT of checkoutFile contains " & headdocument.Children.Count.ToString & " documents.")

                '-- Start of the transaction
                Dim tdocument As IXPlmDocument = xplmPLM.InvokeMethod(headdocument)

                ' The returned document is only logged. Only exceptions produce an error message.
                log(3, "OUTPUT")
                log(3, tdocument)
            End If

            errormessage = ""

        Catch ex As Exception
            errormessage = ex.Message
        Finally
            logEnd(7)
        End Try

        Return errormessage

    End Function

    ''' <summary>
    ''' Follows the same wrapper pattern as checkoutAllParents, here for the check-in.
    ''' </summary>
    Private Function checkinAllParents(ByVal parentObjects As IXPlmDocumentCollection) As String
        Dim errormessage As String = ""

        '-- Activates the start method and when leaving the method
        ' deactivates it again.
        Try
            logStart(7)

            ' checkinObjects can throw exceptions
            errormessage = checkinObjects(parentObjects)

        Catch ex As Exception
            errormessage = ex.Message
        Finally
            logEnd(7)
        End Try

        Return errormessage

    End Function

    ''' <summary>
    ''' Checks in with checkinFilesOverwriteLatestVersion, one checkinFile child per document. Both
    ''' callers pass at least one document. Unlike checkoutObjects, ShowDlg is left as the action
    ''' defines it.
    ''' </summary>
    Private Function checkinObjects(ByVal parentObjects As IXPlmDocumentCollection) As String
        Dim errormessage As String = ""

        Try
            logStart(7)

            ' Encapsulate documents into a checkinFiles document.

            Dim headdocument As IXPlmDocument = New CXPlmDocument
            ' The ParameterList contains the name of the method (you want to invoke) to be passed to the PLMSolidWorks.
            ' The method name is an XML document holding the contens of the tag ActionName defined in transactions.xml.
            ' The XML document will be sent to the SOLIDWORKS PDMP together with the Child Documents
            headdocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkinFilesOverwriteLatestVersion", Nothing)

            ' check the preconditions
            If headdocument.ParameterList Is Nothing Then
                errormessage = String.Format(xplmApp.GetMessage("R236"), "checkinFile")
                Return errormessage
            End If

            log(3, "HEADDOCUMENT of checkinFilesOverwriteLatestVersion")
            log(3, headdocument)

            ' Definition of the Child Documents
            For Each olDocument As IXPlmDocument In parentObjects

                ' Encapsulate documents into a checkinFile document.
                Dim childDocument As IXPlmDocument = New CXPlmDocument
                ' The ParameterList contains the name of the method (you want to invoke) to be passed to the PLMSolidWorks.
                ' The method name is an XML document holding the contens of the tag ActionName defined in transactions.xml.
                ' The XML document will be sent to the SOLIDWORKS PDMP together with the Child Documents
                childDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "checkinFile", olDocument)
                ' check the preconditions
                If childDocument.ParameterList Is Nothing Then
                    errormessage = String.Format(xplmApp.GetMessage("R236"), "checkinFile")
                    Return errormessage
                End If

                ' add the new document to the header document.

                If headdocument.Children Is Nothing Then
                    headdocument.Children = New CXPlmDocumentCollection
                End If

                headdocument.Children.Add(childDocument)

            Next
            log(3, "CHILDDOCUMENT of checkoutFile contains " & headdocument.Children.Count.ToString & " documents.")

            '-- Start of the transaction
            Dim tdocument As IXPlmDocument = xplmPLM.InvokeMethod(headdocument)

            log(3, "OUTPUT")
            log(3, tdocument)
            errormessage = ""

        Catch ex As Exception
            errormessage = ex.Message
        Finally
            logEnd(7)
        End Try

        Return errormessage

    End Function

    ''' <summary>
    ''' The renamed model is checked out and back in through the same helpers as the parents, using
    ''' a bare document that carries only ModelFullName.
    ''' </summary>
    Private Function checkOutAndCheckInRenamedObject(ByVal newModelFullName As String) As String

        Dim errormessage As String = ""

        Try
            logStart(7)

            '-- SolidWorksPDM-specific method transacation.xml/checkout
            ' Encapsulate document into a checkoutFile document.
            Dim headdocument As IXPlmDocument = New CXPlmDocument
            ' The ParameterList contains the name of the method (you want to invoke) to be passed to the plug-in.
            headdocument.ParameterList = New CParameterList
            headdocument.ParameterList.FieldCollection = New CFieldCollection
            ' This field is all that GetXmlParameterList receives for the renamed model.
            headdocument.ParameterList.FieldCollection.AddField("ModelFullName", newModelFullName)

            Dim oCDocColl As XPlmComDataTypes.IXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection
            oCDocColl.Add(headdocument)

            ' Failures from the checkout and the check-in are shown to the user here.
            Dim checkoutErrormessage As String = checkoutObjects(oCDocColl)
            If Not String.IsNullOrEmpty(checkoutErrormessage) Then
                ShowMessageBox(checkoutErrormessage, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                Return errormessage
            End If

            ' bugfix 5931 : update to filetime after modifying the file programatically to prevent from dialog from creo
            System.IO.File.SetLastWriteTime(newModelFullName, System.DateTime.Now)

            '-- SolidWorksPDM-specific method transacation.xml/checkin
            Dim checkinErrormessage As String = checkinObjects(oCDocColl)
            If Not String.IsNullOrEmpty(checkinErrormessage) Then
                ShowMessageBox(checkinErrormessage, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
            End If

        Catch ex As Exception
            errormessage = ex.Message
            ShowMessageBox(errormessage, xplmApp.GetMessage("PDMP0071"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
        Finally
            logEnd(7)
        End Try

        Return errormessage

    End Function

    Private Function isCheckedOutBySomeoneElse(ByVal aDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False
        Try
            logStart(9)

            ' An empty LockedByUser means the document is not checked out at all, and that does
            ' not count as checked out by someone else.
            If aDoc IsNot Nothing AndAlso String.IsNullOrEmpty(aDoc.ParameterList.FieldCollection.getItemByName2("LockedByUser")) Then
                log(9, "Object is not checked out!")
                Return False
            End If

            ' Any lock that does not match the current session counts as someone else's.
            If isCheckedOutByCurrentUser(aDoc) Then
                log(9, "Object is checked out by current user!")
                Return False
            End If

            log(9, "Object is not checked out by current user!")
            Return True

        Catch exp As Exception
            Throw
        Finally
            logEnd(9)
        End Try

    End Function

    Private Function isCheckedOutByCurrentUser(ByVal aDoc As IXPlmDocument) As Boolean
        Dim result As Boolean = False

        Try
            logStart(9)

            Dim fields As XPlmComDataTypes.IFieldCollection = aDoc.ParameterList.FieldCollection

            Dim lockedOnComputer As String = fields.getItemByName2("LockedOnComputer")
            Dim lockedByUser As String = fields.getItemByName2("LockedByUser")
            Dim lockedInFolder As String = fields.getItemByName2("LockedInFolder")

            Dim sessionName As String = buildSessionName(lockedOnComputer, lockedByUser, lockedInFolder)
            Dim currentSessionName As String = getCurrentSessionName()

            ' remove last backslash
            If Not String.IsNullOrEmpty(currentSessionName) AndAlso currentSessionName.Length > 1 Then
                ' Only the final character is removed, whatever it is. Names of length 1 or less
                ' are kept as they are.
                currentSessionName = currentSessionName.Remove(currentSessionName.Length - 1)
            End If

            ' Both checks compare by prefix and ignore case. A lock whose session name starts with
            ' the current session name counts as the current user's.
            If Not String.IsNullOrEmpty(currentSessionName) AndAlso sessionName.StartsWith(currentSessionName, True, Nothing) Then
                log(9, "Object is checked out by current user!")
                Return True
            End If

            ' The second attempt uses the session name that includes the full name. A match with
            ' either form counts as checked out by the current user.
            currentSessionName = getCurrentSessionNameWithFullName()

            ' remove last backslash
            If Not String.IsNullOrEmpty(currentSessionName) AndAlso currentSessionName.Length > 1 Then
                currentSessionName = currentSessionName.Remove(currentSessionName.Length - 1)
            End If

            If Not String.IsNullOrEmpty(currentSessionName) AndAlso sessionName.StartsWith(currentSessionName, True, Nothing) Then
                Return True
            End If

            log(9, "Object is not checked out by current user!")
            Return False

        Catch exp As Exception
            Throw
        Finally
            logEnd(9)
        End Try

    End Function

    ''' <summary>
    ''' Returns its argument unchanged, so Rename reloads exactly the filtered parents.
    ''' </summary>
    Public Function retrieveObjectsToLoad(ByVal parentObjects As IXPlmDocumentCollection) As IXPlmDocumentCollection

        Return parentObjects

    End Function

    ''' <summary>
    ''' Sends one renameFiles transaction with a single renameFile child built from ModelFullName
    ''' and NewName. Exceptions are rethrown to Rename, whose Finally still removes InRename.
    ''' </summary>
    Private Function RenameInSolidWorksPDM(ByVal sourcefile As String, ByVal destfile As String) As IXPlmDocument
        '-- Begin of method

        Try
            logStart(7)

            ' ------------------------------------------------
            ' -- Definition of a new File Object to be sent
            ' -- to the SolidWorksPDM host.

            '-- SolidWorksPDM-specific method transacation.xml/renameFiles

            '-- Method Definition
            ' Encapsulate the file into the renameFiles document.
            Dim headdocument As CXPlmDocument = New CXPlmDocument
            ' The ParameterList contains the name of the method (you want to invoke) to be passed to the PLMSolidWorks.
            ' The method name is an XML document holding the contens of the tag ActionName defined in transactions.xml.
            ' The XML document will be sent to the SOLIDWORKS PDMP together with the Child Documents
            headdocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "renameFiles", Nothing)

            log(9, "HEADDOCUMENT of renameFiles")
            log(9, headdocument)

            ' documents for renameFile method
            Dim renameInputDoc As CXPlmDocument = New CXPlmDocument
            renameInputDoc.ParameterList = New CParameterList
            Dim renameInputFields As CFieldCollection = New CFieldCollection
            renameInputFields.AddField("ModelFullName", sourcefile)
            renameInputFields.AddField("NewName", destfile)
            renameInputDoc.ParameterList.FieldCollection = renameInputFields

            Dim renameFileDoc As CXPlmDocument = New CXPlmDocument
            renameFileDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "renameFile", renameInputDoc)
            If headdocument.Children Is Nothing Then headdocument.Children = New CXPlmDocumentCollection
            headdocument.Children.Add(renameFileDoc)

            log(9, "CHILDDOCUMENT of renameFiles")
            log(9, renameFileDoc)

            RenameInSolidWorksPDM = xplmPLM.InvokeMethod(headdocument)

        Catch ex As Exception
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Renames the model in the CAD session from modelFullName to originModelPath combined with
    ''' newName. Returns False only when an exception was caught and passed to errorhandler.
    ''' </summary>
    Private Function RenameInCreoParametric(ByVal modelFullName As String, ByVal originModelPath As String, ByVal newName As String) As Boolean

        '-- Activates the start method and when leaving the method
        ' deactivates it again.
        Dim result As Boolean = False

        Dim ChangeWorkingDirectoryBack As Boolean = False
        'This should not be necessary for Creo, but in unsaved lifecycle states without file in the workspace, the file must not be renamed in the 'Vaults' subfolder.
        Dim currentWorkingDirectory As String = xplmCAD.GetWorkingDirectory()
        Dim temporaryWorkingDirectoryPath As String = String.Empty
        Try
            logStart(3)
            Dim newModelPath As String = System.IO.Path.Combine(originModelPath, newName)

            ' The renamed model won't exist in the workspace before the check-out.
            ' Therefore, the rename should happen in a temporary folder.

            If Not String.IsNullOrEmpty(currentWorkingDirectory) Then

                ' remove last backslash
                If currentWorkingDirectory.EndsWith("\") Then
                    currentWorkingDirectory = currentWorkingDirectory.Substring(0, currentWorkingDirectory.Length - 1)
                End If

                ' The temporary folder is used only when the working directory is the model's own
                ' folder. The trailing backslash is stripped first so both forms compare equal.
                If String.Equals(currentWorkingDirectory.ToLower(), originModelPath.ToLower(), StringComparison.InvariantCultureIgnoreCase) Then

                    ' GetRandomFileName gives a new folder name under the temp path on each call.
                    temporaryWorkingDirectoryPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
                    System.IO.Directory.CreateDirectory(temporaryWorkingDirectoryPath)
                    log(10, String.Format("Temporarily change the active working directory to ({0})", temporaryWorkingDirectoryPath))
                    xplmCAD.SetWorkingDirectory(temporaryWorkingDirectoryPath)
                    log(10, "Active working directory changed")

                    ' This is set only after the working directory was changed, so the Finally
                    ' block restores nothing that was not changed.
                    ChangeWorkingDirectoryBack = True
                End If

            End If

            log(g_LogLevel_BugTracing, "CAD Rename starts now")
            xplmCAD.Rename(modelFullName, newModelPath, True)
            log(g_LogLevel_BugTracing, "File is renamed from " & modelFullName & " to " & newModelPath)
            EliminateCreoVersionFiles(newModelPath, True)
            result = True

        Catch ex As Exception
            log(3, "Exception during Rename: " & ex.ToString)
            errorhandler(ex)
        Finally
            If ChangeWorkingDirectoryBack Then
                log(10, String.Format("Change the active working directory back to ({0})", currentWorkingDirectory))
                xplmCAD.SetWorkingDirectory(currentWorkingDirectory)
                log(10, "Active working directory restored")
                ' The temporary folder is deleted with all its contents only after the working
                ' directory points back to the original one.
                My.Computer.FileSystem.DeleteDirectory(temporaryWorkingDirectoryPath, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            logEnd(3)
        End Try

        Return result
    End Function

End Module
