' Reads or writes model properties for the model currently chosen in the CAD session, after
' checking that the model is stored in the vault. showProperties and updateProperties both resolve
' a model path the same way: the first selected component, or the active document when nothing is
' selected. Both then connect, refresh the vault details and stop with a message if the file is
' unknown to the vault. showProperties sends a file-card request built from the transaction XML.
' updateProperties writes one named property structure to the model, reads it back through
' GetCreoParameters and shows the values with reportResult.
Imports System.Windows.Forms
Imports XPlmComDataTypes

Module MProperties
    Public Function showProperties() As Boolean
        Dim retval As Boolean = False
        Try
            logStart(3)
            Dim result, document As IXPlmDocument
            Dim fileDetailList As IXPlmDocumentCollection
            Dim fullName As String = String.Empty
            ' The collection is indexed from 1, so Item(1) is the first selected component. Any
            ' further selections are ignored.
            fileDetailList = xplmCAD.GetSelectedComponents()
            If fileDetailList Is Nothing OrElse fileDetailList.Count < 1 Then
                fullName = xplmCAD.GetActiveDocument()
            Else
                fullName = fileDetailList.Item(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If
            Dim activeDocument As IXPlmDocument
            ' A Nothing result covers both an empty path and a file that is not in the vault.
            ' Either way the method returns False without connecting.
            activeDocument = getActiveDocumentIfFileIsStoredInVault(fullName)
            If activeDocument Is Nothing Then
                log(3, "No active document or file not stored in SOLIDWORKS PDMP.")
                ' Focus is handed back to the CAD window on the early-return paths as well as on
                ' success. Only the exception and null-parameter-list paths skip this.
                ActivateCreoParametricWindow(fullName)
                Return retval
            Else
                ' The connection uses the path stored on the vault document, not the locally
                ' resolved fullName.
                If Not connect(activeDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
                    Return False
                End If
                Dim pList As New CXPlmDocumentCollection
                pList.Add(activeDocument)
                ' Vault details are filled into activeDocument through this one-item collection.
                ' isPlmUnknown depends on them, so the order must stay.
                getFileDetailsBulk(pList)
                If isPlmUnknown(activeDocument) Then
                    ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), activeDocument.ParameterList.FieldCollection.getItemByName2("ModelName")), "", MessageBoxButtons.OK, MessageBoxIcon.Information, System.Windows.Forms.DialogResult.OK)
                    ActivateCreoParametricWindow(fullName)
                    Return True
                Else
                    document = New CXPlmDocument
                    ' A head document from the "showFileCards" entry carries one child built from
                    ' "showFileCard" for the active document. If the XML yields no list, the
                    ' method returns False before any request is sent.
                    document.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "showFileCards", Nothing)
                    If document.ParameterList Is Nothing Then
                        Return False
                    Else
                        log(g_LogLevel_BugTracing, "HEADDOCUMENT")
                        log(g_LogLevel_BugTracing, document)
                        Dim child As IXPlmDocument
                        child = New CXPlmDocument
                        child.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "showFileCard", activeDocument)
                        If document.Children Is Nothing Then
                            document.Children = New CXPlmDocumentCollection
                        End If
                        document.Children.Add(child)
                        log(g_LogLevel_BugTracing, "CHILDDOCUMENT")
                        log(g_LogLevel_BugTracing, child)
                        ' The request is sent as one call with the head and its single child. The
                        ' result is only logged and does not affect the return value.
                        result = xplmPLM.InvokeMethod(document)
                        log(g_LogLevel_BugTracing, "OUTPUT")
                        log(g_LogLevel_BugTracing, result)
                        ActivateCreoParametricWindow(fullName)
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            log(3, ex)
            ' Exceptions are logged here and then rethrown, whereas updateProperties passes them
            ' to errorhandler instead.
            Throw
        Finally
            logEnd(3)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' transaction names the XML entry whose "CustomProperties" structure supplies the fields to
    ''' write. The result is False unless the read-back succeeds and reportResult runs.
    ''' </summary>
    Public Function updateProperties(ByVal transaction As String) As Boolean
        Dim retval As Boolean = False
        Try
            logStart(3)
            Dim fileDetailList As IXPlmDocumentCollection
            Dim fullName As String = String.Empty

            fileDetailList = xplmCAD.GetSelectedComponents()
            If fileDetailList Is Nothing OrElse fileDetailList.Count < 1 Then
                fullName = xplmCAD.GetActiveDocument()
            Else
                fullName = fileDetailList(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim activeDocument As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(fullName)
            If activeDocument Is Nothing Then
                log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
            Else
                If Not (connect(activeDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName"))) Then
                    Return False
                Else
                    Dim pList As New CXPlmDocumentCollection
                    pList.Add(activeDocument)
                    getFileDetailsBulk(pList)
                    ' Local versions are loaded here but not in showProperties. Both calls must
                    ' precede isPlmUnknown.
                    getLocalVersions(pList)
                    If isPlmUnknown(activeDocument) Then
                        ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), fullName), "", _
                                       MessageBoxButtons.OK, MessageBoxIcon.Information, _
                                       System.Windows.Forms.DialogResult.OK)
                        Return False
                    Else
                        Dim fieldCollection As IFieldCollection
                        ' If the entry has no "CustomProperties" structure, the exception reaches
                        ' the Catch below and the method returns False.
                        fieldCollection = xplmUtilities.GetXmlParameterList(transactionXmlFile, transaction, activeDocument).getStructure("CustomProperties").FieldCollection

                        ' The same field collection is used for writing and then for reading back.
                        ' The values shown afterwards are therefore those the model reports for
                        ' exactly these fields.
                        SetCreoParameters(fullName, fieldCollection)

                        Dim structurCollection As IStructureCollection


                        ' A Nothing return means the read failed inside GetCreoParameters. In that
                        ' case nothing is reported and retval stays False.
                        structurCollection = GetCreoParameters(fullName, fieldCollection)

                        If Not (structurCollection Is Nothing) Then
                            retval = reportResult(structurCollection)
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(3)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Wraps the given fields in a single structure and writes it to the model. Errors go to
    ''' errorhandler inside this method, so the caller goes on to the read-back either way.
    ''' </summary>
    Private Sub SetCreoParameters(ByVal modelFullName As String, ByVal iFieldCollection As IFieldCollection)
        Try
            logStart(6)
            Dim pStructureCollection As IStructureCollection = New CStructureCollection()

            Dim pStructure As IStructure = New CStructure() With {
                .FieldCollection = iFieldCollection,
                .Name = "SOLIDWORKS PDM Properties"
            }
            pStructureCollection.Add(pStructure)
            log(g_LogLevel_Debug, String.Format("Setting {0} Creo Parametric Properties", iFieldCollection.Count))
            xplmCAD.SetProperties(modelFullName, pStructureCollection)

            log(g_LogLevel_Debug, "Setting Creo Parametric Properties was successful")

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(6)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same single-structure request as SetCreoParameters and returns that collection
    ''' after GetProperties. Whatever the read produced is looked up there by name.
    ''' </summary>
    Private Function GetCreoParameters(ByVal modelFullName As String, ByVal iFieldCollection As IFieldCollection) As IStructureCollection
        GetCreoParameters = Nothing
        Try
            logStart(6)
            Dim pStructureCollection As IStructureCollection = New CStructureCollection()
            Dim pStructure As IStructure = New CStructure() With {
                .FieldCollection = iFieldCollection,
                .Name = "SOLIDWORKS PDM Properties"
            }
            pStructureCollection.Add(pStructure)
            log(g_LogLevel_BugTracing, "Getting Creo Parametric Properties")
            xplmCAD.GetProperties(modelFullName, pStructureCollection)
            Return pStructureCollection
        Catch ex As Exception
            ' After errorhandler, execution falls through to Return Nothing. updateProperties
            ' checks for that value.
            errorhandler(ex)
        Finally
            logEnd(6)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is set to True at the start, and no shown path assigns False. A caller therefore
    ''' gets True whenever this method is reached.
    ''' </summary>
    Private Function reportResult(ByVal pStructureCollection As IStructureCollection) As Boolean
        reportResult = True
        Try
            logStart(g_LogLevel_Debug)
            Dim iStructure As IStructure
            iStructure = pStructureCollection.getItemByName("SOLIDWORKS PDM Properties")
            ' Reports when the structure holds one or more fields; otherwise the failure is
            ' only logged.
            If Not (iStructure Is Nothing) AndAlso Not (iStructure.FieldCollection Is Nothing) _
                AndAlso iStructure.FieldCollection.Count > 0 Then
                    log(10, String.Format("Getting Creo Parametric Properties successfull. {0} Properties fetched", iStructure.FieldCollection.Count))
                    ' The first line is the resource header. Each field then adds its own line to
                    ' it.
                    Dim msg As String = GetResourceText("0090", "PDMP") & Environment.NewLine
                    For Each field As IField In iStructure.FieldCollection
                        ' Appends one line per field. For example, a header "H" and a field Color
                        ' = Red gives "H", then "Color with value Red". Only the new line is
                        ' formatted, so braces in the text already collected stay as they are.
                        msg &= String.Format("{0} with value {1}" & Environment.NewLine, field.Name, field.Value)
                    Next

                    ShowMessageBox(msg, GetResourceText("0165", "R"), _
                                   MessageBoxButtons.OK, MessageBoxIcon.Information, _
                                   System.Windows.Forms.DialogResult.OK)
                    reportResult = True
                Else
                    ' Only the log records this case; the user sees no message.
                    log(10, "Getting Creo Parametric Properties failed. No Properties fetched")
                End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(g_LogLevel_Debug)
        End Try
    End Function

End Module
