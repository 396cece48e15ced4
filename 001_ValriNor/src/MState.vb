' Changes the lifecycle state of one vault document and reports success as a Boolean. The target
' is the component at index 1 of the current selection, or the active document if nothing is
' selected. That path is resolved to a vault document, a connection is made and its details are
' refreshed. Unknown or checked-out files are handled with a message or a check-in prompt.
' Otherwise a nested request is built from transactionXmlFile, sent through xplmPLM.InvokeMethod,
' and success means the reply carries at least one table.
Imports System.Windows.Forms

Module MState

    ''' <summary>
    ''' Changes state of the selected file 
    ''' </summary>
    ''' <returns>success of function as boolean</returns>
    Public Function changeState() As Boolean

        ' Starts as False so that every Exit Try that does not set it reports failure, including
        ' the not-in-vault, failed-connect and missing-parameter-list paths.
        changeState = False

        Try

            ' Paired with logEnd in Finally, which runs on every exit path, including Exit Try and
            ' exceptions.
            MUtilities.logStart(3)

            Dim selectComps As XPlmComDataTypes.IXPlmDocumentCollection
            Dim filePath As String = String.Empty

            selectComps = xplmCAD.GetSelectedComponents()

            ' A missing or empty selection falls back to the active document; with several
            ' components selected, only the one at index 1 is used.
            If selectComps Is Nothing OrElse selectComps.Count < 1 Then
                filePath = xplmCAD.GetActiveDocument
            Else
                filePath = selectComps.getItem(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim pXPlmDoc As XPlmComDataTypes.IXPlmDocument
            pXPlmDoc = MUtilities.getActiveDocumentIfFileIsStoredInVault(filePath)

            If pXPlmDoc Is Nothing Then
                MUtilities.log(3, "No active document or file not stored in SOLIDWORKS PDMP.")
                MUtilities.ActivateCreoParametricWindow(filePath)
                Exit Try
            End If

            If Not MUtilities.connect(pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
                changeState = False
                Exit Try
            End If

            Dim xplmDocCol As XPlmComDataTypes.IXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection()
            xplmDocCol.Add(pXPlmDoc)
            ' Details are refreshed before the status checks below, because isPlmUnknown and the
            ' checked-out tests read the document's fields.
            Call MUtilities.getFileDetailsBulk(xplmDocCol)

            ' An unknown status is treated as an informational outcome: the user sees a message
            ' and the function still returns True.
            If MUtilities.isPlmUnknown(pXPlmDoc) Then
                Call MUtilities.ShowMessageBox(String.Format(MUtilities.GetResourceText("0040", "PDMP"), pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                MUtilities.ActivateCreoParametricWindow(filePath)
                changeState = True
                Exit Try
            End If

            ' If the current user holds the checkout, the user must choose to check the file in
            ' first. Answering No ends the operation and returns True without changing state.
            If MAccess.isCheckedOutByUser(pXPlmDoc) Then
                Dim resp As DialogResult = MUtilities.ShowMessageBox(MUtilities.GetResourceText("0094", "PDMP"), "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, DialogResult.OK)
                If resp = DialogResult.No Then
                    MUtilities.log(3, "User aborted Change State. Leaving positiv")
                    MUtilities.ActivateCreoParametricWindow(filePath)
                    changeState = True
                    Exit Try
                Else
                    MAccess.Checkin(pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"), True)
                    Dim docCol As XPlmComDataTypes.IXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection()
                    docCol.Add(pXPlmDoc)
                    ' After the check-in, details are reloaded so that the next test sees the
                    ' current status. If the file is still checked out, the check-in did not take
                    ' effect and the state change is skipped, still returning True.
                    Call MUtilities.getFileDetailsBulk(docCol)
                    If MAccess.isCheckedOutByUser(pXPlmDoc) = True Then
                        MUtilities.ActivateCreoParametricWindow(filePath)
                        changeState = True
                        Exit Try
                    End If
                End If
            ElseIf MAccess.isCheckedOut(pXPlmDoc) Then
                Call MUtilities.ShowMessageBox(String.Format(MUtilities.GetResourceText("0082", "PDMP"), pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                MUtilities.ActivateCreoParametricWindow(filePath)
                changeState = True
                Exit Try
            End If

            Dim pDocument As XPlmComDataTypes.IXPlmDocument

            ' XMl-Parameterliste für Child
            Dim childDoc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
            childDoc.ParameterList = New XPlmComDataTypes.CParameterList()
            childDoc.ParameterList.FieldCollection = New XPlmComDataTypes.CFieldCollection()
            childDoc.ParameterList.FieldCollection.AddField("ModelFullName", pXPlmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

            ' XMl-Parameterliste 
            Dim doc2 As XPlmComDataTypes.IXPlmDocument

            ' XMl-Parameterliste 
            Dim doc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
            ' The outer "changeStates" parameter list is built without a document, while the inner
            ' "changeState" list is filled from pXPlmDoc. The inner one is attached as the only
            ' child of the request.
            doc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "changeStates", Nothing)
            If doc.ParameterList Is Nothing Then
                Call MUtilities.log(g_LogLevel_BugTracing, "ParameterList is Nothing")
                Exit Try
            End If

            doc2 = New XPlmComDataTypes.CXPlmDocument()
            doc2.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "changeState", pXPlmDoc)
            If doc2.ParameterList Is Nothing Then
                Call MUtilities.log(g_LogLevel_BugTracing, "ParameterList is Nothing")
                Exit Try
            End If

            doc.Children = New XPlmComDataTypes.CXPlmDocumentCollection()
            doc.Children.Add(doc2)

            pDocument = xplmPLM.InvokeMethod(doc)
            doc = Nothing

            ' The reply counts as valid only if its child at index 1 carries a non-empty
            ' TableCollection. Any missing level shows an error and leaves the result False.
            If pDocument Is Nothing OrElse pDocument.Children Is Nothing OrElse pDocument.Children(1) Is Nothing OrElse pDocument.Children(1).ParameterList Is Nothing OrElse pDocument.Children(1).ParameterList.TableCollection Is Nothing OrElse pDocument.Children(1).ParameterList.TableCollection.Count = 0 Then
                MUtilities.ShowMessageBox(MUtilities.GetResourceText("0037", "PDMP"), MUtilities.GetResourceText("0034", "PDMP"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
                MUtilities.ActivateCreoParametricWindow(filePath)
                Exit Try
            End If

            MUtilities.ActivateCreoParametricWindow(filePath)
            changeState = True

        Catch ex As Exception
            ' Exceptions are routed to the shared handler and the function returns False, since no
            ' True assignment precedes a throwing call.
            Call MUtilities.errorhandler(ex)
        Finally
            Call MUtilities.logEnd()
        End Try

    End Function

End Module
