''' <summary>
''' Pushes locally saved models and the files they reference into the PLM vault by sending documents
''' built from templates in transactionXmlFile. save and AddFilesToVault share one pipeline: resolve
''' the model name, optionally save locally, connect, traverse the model tree, flatten it into
''' documentList and multidocumentList, load file details, require check-out, then send one addFiles
''' request through _AddFiles, which first fills TargetPath through _SetTargetPath; save then also
''' sends updateReferences. AddCopiedFilesToVault takes a separate path: it searches the vaults in a
''' fixed order for a copied file and adds only that file through DetectFileInVaultAndAddItIfFound
''' and AddCopiedFileToVault. Each method catches exceptions, passes them to errorhandler and
''' otherwise returns False.
''' </summary>
Public Module MSave
    ''' <summary>
    ''' The ByRef parameters hand back the resolved model name, after the fallback and the local
    ''' save, and the traversed root, so the caller sees the names that were actually used. Returns
    ''' True once _AddFiles has succeeded and _UpdateReferences has been called.
    ''' </summary>
    Public Function save(ByRef modelFullName As String, ByRef iRoot As XPlmComDataTypes.IXPlmDocument, Optional doSaveOnDisk As Boolean = True) As Boolean
        save = False
        Try
            logStart(g_LogLevel_Production)

            ' An empty or Nothing name falls back to the active document, so callers may pass ""
            ' to work on whatever is open.
            If String.IsNullOrEmpty(modelFullName) Then
                modelFullName = xplmCAD.GetActiveDocument
            End If

            If doSaveOnDisk = True Then
                ' The local save may return a different name. Reassigning it makes every later
                ' step, including the cleanup in Finally, use the returned name.
                modelFullName = CreoLocalSave(modelFullName)
            End If

            ' Exit Try jumps to Finally, so version-file cleanup and logEnd still run and the
            ' result stays False.
            If connect(modelFullName) = False Then
                Exit Try
            End If

            ' AddFilesToVault uses the same traversal mode, so both paths flatten the same tree.
            iRoot = DoTraverseModel(modelFullName, TraverseMode.StandardCompoentsTrue)

            If iRoot Is Nothing Then
                log(g_LogLevel_BugTracing, "TraverseModel produced Nothing")
                ' Throwing here, instead of exiting, sends the failure through errorhandler with
                ' resource text 0037.
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If

            'Collect all file_relations(childs) and save them in a collection (documentList)
            Dim documentList As XPlmComDataTypes.CXPlmDocumentCollection = Nothing
            Dim multidocumentList As XPlmComDataTypes.CXPlmMultiMapDocumentCollection = Nothing
            ' Both lists start as Nothing, and the later steps rely on Flat having filled them:
            ' documentList as the per-file list, and multidocumentList as the lookup that
            ' _AddFiles uses to update duplicates.
            Flat(iRoot, documentList, multidocumentList, False, False, False)

            log(g_LogLevel_BugTracing, "document collection was created")

            'For all childs collect fileinformation(class of each child) and save them in the collection
            getFileDetailsBulk(documentList)
            'documents have to be checked out
            If isPlmUnknown(iRoot) = False AndAlso isCheckedOutByUser(iRoot) = False Then
                Throw New Exception($"{iRoot.ParameterList.FieldCollection.getItemByName2("ModelFullName")} is not checked out")
            End If

            ' A failed add skips reference updating entirely. The add comes first because
            ' _AddFiles merges its results back into the flattened documents.
            If _AddFiles(documentList, multidocumentList) = False Then
                save = False
                Exit Try
            End If

            log(g_LogLevel_BugTracing, "adding of files was executed")

            _UpdateReferences(documentList)
            log(g_LogLevel_BugTracing, "updating of references was executed")

            save = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            ' Runs on every exit path, including Exit Try and exceptions. It uses modelFullName as
            ' it stood at that moment, which is still the caller's original name if the local save
            ' threw.
            EliminateCreoVersionFiles(modelFullName, True)
            log(g_LogLevel_BugTracing, $"Clean up version files for {modelFullName}  was executed")

            logEnd(g_LogLevel_Production)
        End Try
    End Function

    ''' <summary>
    ''' Searches for a copy named destModelName in a fixed order: LocalVaultDir first, then the
    ''' vault whose name is a prefix of origModelFullName, then every remaining vault. The first
    ''' vault where the file is found and added ends the search with True. If none succeeds, the
    ''' function falls through and returns False.
    ''' </summary>
    Public Function AddCopiedFilesToVault(ByVal origModelFullName As String, ByVal destModelName As String) As Boolean
        AddCopiedFilesToVault = False
        Try
            logStart(g_LogLevel_Production)
            ' Remembers the connection to restore after probing other vaults. It stays empty when
            ' LocalVaultDir is not set, and then no restore happens.
            Dim LastCreoQUAVILIOConnection As String = String.Empty
            If String.IsNullOrEmpty(LocalVaultDir) = False Then
                'Seach in local vault for origModelFullName.*
                If DetectFileInVaultAndAddItIfFound(LocalVaultDir, destModelName, origModelFullName) Then
                    Return True
                End If
                LastCreoQUAVILIOConnection = LocalVaultDir
            End If
            'Search in other vaults for origModelFullName.*
            Dim xDocVaultViews As XPlmComDataTypes.IXPlmDocument = getVaultViews()
            If xDocVaultViews Is Nothing Then
                log(10, "No Vault Views found")
                logEnd(10)
                Return False
            End If
            Dim xStructureResult As XPlmComDataTypes.IStructure = xDocVaultViews.ParameterList.getStructure("Result")
            If xStructureResult Is Nothing OrElse xStructureResult.FieldCollection.Count < 1 Then
                log(10, "No Vault Views found")
                logEnd(10)
                Return False
            End If
            Dim origModelVaultView As String = Nothing
            For Each ifieldVault As XPlmComDataTypes.IField In xStructureResult.FieldCollection
                ' Vault names are taken from the field names of the Result structure, not from
                ' their values.
                Dim vault As String = ifieldVault.Name
                ' Case-insensitive prefix test. The loop does not stop at a match, so when several
                ' vault names are prefixes the last one in collection order wins. For example,
                ' with vaults C:\V and C:\V\Sub in that order, C:\V\Sub\a.prt picks C:\V\Sub.
                If (origModelFullName.StartsWith(vault, True, Nothing)) Then
                    log(10, "Original file belongs to " + vault)
                    logEnd(10)
                    origModelVaultView = vault
                End If
            Next
            If Not origModelVaultView Is Nothing Then
                disconnect()
                ' The VB literal "\\" is two backslash characters, so connect receives the vault
                ' name followed by two backslashes. Every reconnect in this method builds its
                ' argument the same way.
                connect(origModelVaultView + "\\")
                Dim foundInOrigVault As Boolean = DetectFileInVaultAndAddItIfFound(origModelVaultView, destModelName, origModelFullName)
                ' The previous connection is restored before the result is checked, so even after
                ' a successful add the session is back on LocalVaultDir.
                If Not String.IsNullOrEmpty(LastCreoQUAVILIOConnection) Then
                    disconnect()
                    connect(LastCreoQUAVILIOConnection + "\\")
                End If
                If foundInOrigVault Then
                    Return True
                End If
            End If
            'Scan the rest vaults for origModelFullName.*
            For Each ifieldVault As XPlmComDataTypes.IField In xStructureResult.FieldCollection
                Dim vault As String = ifieldVault.Name
                ' Skips the owning vault, already tried above, and the local vault dir, tried
                ' first.
                If (origModelFullName.StartsWith(vault, True, Nothing) = False) And
                stringEqualsIgnoreCase(vault, LastCreoQUAVILIOConnection) = False Then
                    disconnect()
                    connect(vault + "\\")
                    Dim foundInVault As Boolean = DetectFileInVaultAndAddItIfFound(vault, destModelName, origModelFullName)
                    If Not String.IsNullOrEmpty(LastCreoQUAVILIOConnection) Then
                        disconnect()
                        connect(LastCreoQUAVILIOConnection + "\\")
                    End If
                    If foundInVault Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(g_LogLevel_Production)
        End Try
    End Function

    ''' <summary>
    ''' Looks in vault for destModelName with any extension, passing origModelFullName along to
    ''' FindFileInVault, and adds the hit. Returns False when nothing is found or on error.
    ''' </summary>
    Private Function DetectFileInVaultAndAddItIfFound(ByVal vault As String, ByVal destModelName As String, ByVal origModelFullName As String) As Boolean
        DetectFileInVaultAndAddItIfFound = False
        Try
            logStart(g_LogLevel_BugTracing)
            Dim searchFile As String = FindFileInVault(vault, destModelName + ".*", origModelFullName)
            If searchFile IsNot Nothing Then
                Dim targetPath As String = System.IO.Path.GetDirectoryName(searchFile)
                ' For a hit D:\v\p\part.prt and destModelName part, targetPath becomes
                ' D:\v\p\part: the folder of the found file plus the bare destination name.
                targetPath = IO.Path.Combine(targetPath, destModelName)
                ArrangeModelFullNameVersionToModelFullName(searchFile, targetPath)
                ' True means a file was found and added. AddCopiedFileToVault handles its own errors
                ' and returns False when the add failed.
                Return AddCopiedFileToVault(targetPath)
            End If
            Return False
        Catch ex As Exception
            errorhandler(ex)
            Return False
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-file addFiles request. A document holding ModelFullName and TargetPath is
    ''' rendered through the addFile template into a header, which becomes the only child of the
    ''' addFiles document. Returns True once InvokeMethod returns, without inspecting its output.
    ''' </summary>
    Private Function AddCopiedFileToVault(ByRef modelFullName As String) As Boolean
        AddCopiedFileToVault = False
        Try
            logStart(g_LogLevel_BugTracing)
            Dim aPlmDoc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
            Dim apl As XPlmComDataTypes.IParameterList = New XPlmComDataTypes.CParameterList
            Dim afc As XPlmComDataTypes.IFieldCollection = New XPlmComDataTypes.CFieldCollection
            ' TargetPath is the folder of modelFullName, e.g. D:\v\p for D:\v\p\part.
            Dim Directory As String = System.IO.Path.GetDirectoryName(modelFullName)

            afc.AddField("ModelFullName", modelFullName)
            afc.AddField("TargetPath", Directory)
            apl.FieldCollection = afc
            aPlmDoc.ParameterList = apl

            Dim header As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
            ' The two fields set above are the only input the addFile template receives here.
            header.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "addFile", aPlmDoc)
            Dim addFilesChilds As XPlmComDataTypes.IXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection
            addFilesChilds.Add(header)

            Dim addFilesIndocument As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
            addFilesIndocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "addFiles", Nothing)
            ' Without the addFiles template the add is skipped and reported as failed.
            If addFilesIndocument.ParameterList Is Nothing Then
                Return False
            End If
            If addFilesIndocument.Children Is Nothing Then
                addFilesIndocument.Children = New XPlmComDataTypes.CXPlmDocumentCollection
            End If
            ' The collection created just above is replaced, so the request carries exactly the
            ' single header.
            addFilesIndocument.Children = addFilesChilds
            log(7, "Calling AddFiles for the copied file " + modelFullName + " while submitting the following:")
            log(7, addFilesIndocument)

            Dim xPlmAddFiles As XPlmComDataTypes.IXPlmDocument = xplmPLM.InvokeMethod(addFilesIndocument)
            log(7, "OUTPUT")
            log(7, xPlmAddFiles)
            AddCopiedFileToVault = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

    ''' <summary>
    ''' Same pipeline as save up to the add, with an extra vault-membership gate and no reference
    ''' update. The ByRef arguments return the resolved name and the traversed root.
    ''' </summary>
    Public Function AddFilesToVault(ByRef modelFullName As String, ByRef iRoot As XPlmComDataTypes.IXPlmDocument, Optional doSaveOnDisk As Boolean = True) As Boolean
        AddFilesToVault = False
        Try
            logStart(g_LogLevel_Production)
            ' As in save, the vault check and connect run on the name after the active-document
            ' fallback and the local save. Unlike save, no version files are cleaned up here.
            If String.IsNullOrEmpty(modelFullName) Then
                modelFullName = xplmCAD.GetActiveDocument
            End If

            If doSaveOnDisk = True Then
                modelFullName = CreoLocalSave(modelFullName)
            End If

            ' A file outside every vault ends the method with False before any connect or
            ' traversal.
            If doesFileBelongToAnyVault(modelFullName) = False Then
                log(g_LogLevel_BugTracing, "File does not belong to a vault. Cancel Add Files To Vault process")
                Exit Try
            End If

            If connect(modelFullName) = False Then
                Exit Try
            End If

            iRoot = DoTraverseModel(modelFullName, TraverseMode.StandardCompoentsTrue)

            If iRoot Is Nothing Then
                log(g_LogLevel_BugTracing, "TraverseModel produced Nothing")
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If

            'Collect all file_relations(childs) and save them in a collection (documentList)
            Dim documentList As XPlmComDataTypes.CXPlmDocumentCollection = Nothing
            Dim multidocumentList As XPlmComDataTypes.CXPlmMultiMapDocumentCollection = Nothing
            Flat(iRoot, documentList, multidocumentList, False, False, False)

            log(g_LogLevel_BugTracing, "document collection was created")

            'For all childs collect fileinformation(class of each child) and save them in the collection
            getFileDetailsBulk(documentList)
            'documents have to be checked out
            If isPlmUnknown(iRoot) = False AndAlso isCheckedOutByUser(iRoot) = False Then
                ' Unlike save, the message uses the local name rather than the root's
                ' ModelFullName field.
                Throw New Exception($"{modelFullName} is not checked out")
            End If

            If _AddFiles(documentList, multidocumentList) = False Then
                AddFilesToVault = False
                Exit Try
            End If

            log(g_LogLevel_BugTracing, "adding of files was executed")

            AddFilesToVault = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(g_LogLevel_Production)
        End Try
    End Function


    ''' <summary>
    ''' Gets the PLM status for all documents, fills TargetPath, then sends one addFiles request
    ''' with one addFile entry per eligible document. Each returned entry is merged back into every
    ''' duplicate of the same source file. A document is eligible only if it has no
    ''' XPlmCollaboration structure, has a non-empty TargetPath and its ModelMember is not "1". If
    ''' no document is eligible, nothing is sent and the result is still True.
    ''' </summary>
    Private Function _AddFiles(ByRef documentList As XPlmComDataTypes.CXPlmDocumentCollection, ByRef multidocumentList As XPlmComDataTypes.CXPlmMultiMapDocumentCollection) As Boolean
        _AddFiles = False
        Try
            logStart(g_LogLevel_BugTracing)
            Dim addFilesChilds As XPlmComDataTypes.CXPlmDocumentCollection = Nothing

            ' A failed status lookup stops the method before anything is sent.
            If GetPlmKnownStatusForDocuments(documentList, multidocumentList) = False Then
                Return False
            End If

            ' prepare addFiles
            If _SetTargetPath(documentList) = False Then
                Return False
            End If

            For Each aDocument As XPlmComDataTypes.CXPlmDocument In documentList
                'tmp hack - we have to figure out solution to handle files with version within else where
                'storing them in the ipdm in a general way
                Dim modelFullName As String = aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                Dim modelFullNamewithVersion As String = aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")
                ' Recombines the folder and file name of ModelFullName, e.g. C:\w\a.prt gives
                ' C:\w\a.prt again. That path is passed with ModelFullNameVersion to
                ' ArrangeModelFullNameVersionToModelFullName before the add.
                Dim modelPath As String = IO.Path.Combine(System.IO.Path.GetDirectoryName(modelFullName), System.IO.Path.GetFileName(modelFullName))
                Dim modelMember As String = aDocument.ParameterList.FieldCollection.getItemByName2("ModelMember")
                ArrangeModelFullNameVersionToModelFullName(modelFullNamewithVersion, modelPath)

                log(g_LogLevel_Debug, $"aModelPath = {modelFullName}")

                If aDocument.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") Is Nothing AndAlso
                    String.IsNullOrEmpty(aDocument.ParameterList.FieldCollection.getItemByName2("TargetPath")) = False Then

                    ' Members are left out of the add. _UpdateReferences also treats members
                    ' separately.
                    If modelMember <> "1" Then
                        Dim aAddFileDoc As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument
                        aAddFileDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "addFile", aDocument)

                        ' Created lazily, so Nothing after the loop means no document qualified
                        ' and the PLM is not called.
                        If addFilesChilds Is Nothing Then
                            addFilesChilds = New XPlmComDataTypes.CXPlmDocumentCollection()
                        End If
                        addFilesChilds.Add(aAddFileDoc)
                    Else
                        log(g_LogLevel_Debug, $"Model ""{modelFullName}"" is Member")
                    End If


                End If
            Next

            ' call addFile
            If addFilesChilds IsNot Nothing Then
                Dim addFilesIndocument As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
                addFilesIndocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "addFiles", Nothing)
                ' Without the addFiles template, Exit Try returns False and nothing is sent.
                If addFilesIndocument.ParameterList Is Nothing Then
                    _AddFiles = False
                    Exit Try
                End If
                log(g_LogLevel_Debug, "HEADDOCUMENT")
                log(g_LogLevel_Debug, addFilesIndocument)
                If addFilesIndocument.Children Is Nothing Then
                    addFilesIndocument.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                End If
                addFilesIndocument.Children = addFilesChilds

                Dim iDocAddedFiles As XPlmComDataTypes.IXPlmDocument = xplmPLM.InvokeMethod(addFilesIndocument)
                log(g_LogLevel_Debug, "OUTPUT")
                log(g_LogLevel_Debug, iDocAddedFiles)

                ' Each returned child carries SourceFullName, the key that links a result to the
                ' flattened input documents.
                For Each iDocAddedFile As XPlmComDataTypes.CXPlmDocument In iDocAddedFiles.Children
                    Dim sourceFullName As String = iDocAddedFile.ParameterList.FieldCollection.getItemByName2("SourceFullName")
                    'Update also doubles in the original documentList
                    'Find sameAsRefDoc in OriginalCollection
                    Dim sameRefDocs As XPlmComDataTypes.IXPlmMultiMapDocumentCollection = multidocumentList.Find(sourceFullName.ToLower)
                    If Not sameRefDocs Is Nothing Then
                        Dim orgRefDoc As XPlmComDataTypes.IXPlmDocument = sameRefDocs.GetHeadElement()
                        ' Walks every duplicate of the same file, so all copies in the tree get
                        ' the returned fields, not only the one that was sent.
                        While Not orgRefDoc Is Nothing
                            orgRefDoc.ParameterList.FieldCollection.Update(iDocAddedFile.ParameterList.FieldCollection)
                            orgRefDoc = sameRefDocs.GetNextElement()
                        End While
                    End If
                Next
            End If

            _AddFiles = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd()
        End Try
    End Function

    ''' <summary>
    ''' Builds one updateReferences request holding one updateReference entry per non-member parent
    ''' that has children. Each parent entry holds one child entry per distinct child ModelName, and
    ''' the whole request goes out in a single call. Returns False only when the parent template
    ''' cannot be rendered or an exception occurs.
    ''' </summary>
    Private Function _UpdateReferences(ByRef documentList As XPlmComDataTypes.CXPlmDocumentCollection) As Boolean
        _UpdateReferences = False
        Try
            logStart(g_LogLevel_BugTracing)
            ' prepare updateReference

            Dim updateReferenceIndocument As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
            updateReferenceIndocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "updateReferences", Nothing)

            log(g_LogLevel_Debug, "HEADDOCUMENT")
            log(g_LogLevel_Debug, updateReferenceIndocument)

            For Each aDocument As XPlmComDataTypes.CXPlmDocument In documentList
                ' Hier brauchen wir VaultName   CadName

                If aDocument.ParameterList.FieldCollection.getItemByName2("ModelMember") = "1" Then
                    log(g_LogLevel_Debug, $"Parent ""{aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")}"" is member. So no reference handling needed")
                ElseIf aDocument.Children IsNot Nothing AndAlso aDocument.Children.Count > 0 Then
                    Dim relationHandling As Hashtable = New Hashtable()
                    Dim parentParameterList As XPlmComDataTypes.IParameterList = New XPlmComDataTypes.CParameterList
                    parentParameterList.FieldCollection.AddField("ModelFullName", aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
                    ' The parent entry is rendered only from ModelFullName and an empty
                    ' ModelQuantity, not from the parent's full parameter list.
                    parentParameterList.FieldCollection.AddField("ModelQuantity", "")
                    Dim parentRefDoc As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
                    parentRefDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "updateReference", parentParameterList)
                    ' A failed template stops the whole request, including parents already
                    ' collected, because Exit Try skips the call below.
                    If parentRefDoc.ParameterList Is Nothing Then
                        _UpdateReferences = False
                        Exit Try
                    End If

                    log(g_LogLevel_Debug, "_UpdateReferences: PARENTDOC")
                    log(g_LogLevel_Debug, parentRefDoc)

                    For Each aChild As XPlmComDataTypes.CXPlmDocument In aDocument.Children
                        'addFiles is generating version, so no generic is known to document. So modelFullNameVersion is used as key for lookup and assembling
                        'To be clear, modelFullName is also containing version
                        Dim childModelName As String = aChild.ParameterList.FieldCollection.getItemByName2("ModelName")
                        Dim childModelFullName As String = aChild.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim resultChildPLMdocument As XPlmComDataTypes.IXPlmDocument = aChild
                        ' Duplicates are detected per parent by upper-cased ModelName. For
                        ' example, children Bolt, BOLT and nut give two child entries. The table
                        ' is recreated for each parent, so the same child can appear under
                        ' different parents.
                        If relationHandling.ContainsKey(childModelName.ToUpper) Then
                            log(g_LogLevel_Debug, $"Child ""{childModelFullName}"" already added as relation")
                        Else
                            ' A member child is replaced by the element at index 1 of its own
                            ' children. A member without children is skipped and not recorded, so
                            ' a later child with the same name is tried again.
                            If aChild.ParameterList.FieldCollection.getItemByName2("ModelMember") = "1" Then
                                log(g_LogLevel_Debug, $"Child ""{aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")}"" is member. So no get generic to be child instead")
                                If (aChild.Children IsNot Nothing AndAlso aChild.Children.Count > 0) Then
                                    resultChildPLMdocument = aChild.Children(1)
                                Else
                                    log(g_LogLevel_Debug, $"Child ""{aDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName")}"" is member, but no generic found below :(")
                                    Continue For
                                End If
                            End If
                            Dim refDoc As XPlmComDataTypes.CXPlmDocument = New XPlmComDataTypes.CXPlmDocument()
                            ' Child entries use the chosen document's full parameter list, unlike
                            ' the parent entry.
                            refDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "updateReference", resultChildPLMdocument.ParameterList)

                            log(g_LogLevel_Debug, "_UpdateReferences: CHILDDOC")
                            log(g_LogLevel_Debug, refDoc)

                            If parentRefDoc.Children Is Nothing Then
                                parentRefDoc.Children = New XPlmComDataTypes.CXPlmDocumentCollection()
                            End If
                            parentRefDoc.Children.Add(refDoc)
                            relationHandling.Add(childModelName.ToUpper, resultChildPLMdocument)
                        End If
                    Next
                    If updateReferenceIndocument.Children Is Nothing Then
                        updateReferenceIndocument.Children = New XPlmComDataTypes.CXPlmDocumentCollection
                    End If
                    updateReferenceIndocument.Children.Add(parentRefDoc)
                End If
            Next

            Dim updateReferenceOutParent As XPlmComDataTypes.IXPlmDocument
            ' call updateReference
            updateReferenceOutParent = xplmPLM.InvokeMethod(updateReferenceIndocument)
            log(g_LogLevel_BugTracing, "_UpdateReferences: OUTPUT")
            log(g_LogLevel_BugTracing, updateReferenceOutParent)

            _UpdateReferences = True

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

    ''' <summary>
    ''' Gives a TargetPath, derived from LocalVaultDir, to every document that has no
    ''' XPlmCollaboration data and no TargetPath yet. Existing TargetPath values are left untouched.
    ''' </summary>
    Private Function _SetTargetPath(ByVal documentList As XPlmComDataTypes.CXPlmDocumentCollection) As Boolean
        _SetTargetPath = False
        Try
            logStart(g_LogLevel_Debug)
            Dim resultTargetPath As Boolean = False
            Dim targetPath As String = Nothing
            If documentList IsNot Nothing AndAlso documentList.Count > 0 Then
                For Each adoc As XPlmComDataTypes.CXPlmDocument In documentList
                    If (adoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") IsNot Nothing) Then
                        log(g_LogLevel_Debug + 2, $"Found CLB data for model ""{adoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")}"" So no TargetPath needed, because it is PLM-Known")
                        resultTargetPath = True
                    Else
                        Dim modelFullName As String = String.Empty
                        modelFullName = adoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        log(g_LogLevel_Debug + 2, "ADOC")
                        log(g_LogLevel_Debug + 2, adoc)
                        If (String.IsNullOrEmpty(adoc.ParameterList.FieldCollection.getItemByName2("TargetPath"))) Then
                            log(g_LogLevel_Debug + 2, "TargetPath does not exist in document")
                            ' Case-insensitive prefix test. With LocalVaultDir C:\vault,
                            ' C:\Vault\asm\a.asm gets C:\Vault\asm, while D:\work\a.asm gets an
                            ' empty string. An empty LocalVaultDir always gives the empty string.
                            If Not String.IsNullOrEmpty(LocalVaultDir) AndAlso modelFullName.StartsWith(LocalVaultDir, True, Nothing) Then
                                targetPath = IO.Path.GetDirectoryName(modelFullName)
                            Else
                                targetPath = ""
                            End If

                            log(g_LogLevel_Debug + 2, "TargetPath was determined: " + targetPath)

                            Dim newIfield As XPlmComDataTypes.IField = New XPlmComDataTypes.CField
                            newIfield.Name = "TargetPath"
                            newIfield.Value = targetPath
                            ' The empty value is stored too, and _AddFiles later skips documents
                            ' whose TargetPath is empty.
                            adoc.ParameterList.FieldCollection.Update2(newIfield)
                        End If
                        resultTargetPath = True
                    End If
                Next
            End If
            ' This is True for any non-empty list, whether documents have collaboration data, just
            ' received a TargetPath or already had one. Only an empty list gives False, and
            ' _AddFiles then stops without adding anything.
            _SetTargetPath = resultTargetPath
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(g_LogLevel_Debug)
        End Try
    End Function

End Module
