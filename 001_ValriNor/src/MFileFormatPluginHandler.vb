Imports System.IO
Imports XPlmCreoParametricConnector
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports XPlmComService

Module MFileFormatPluginHandler

    ''' <summary>
    ''' One slot shared by every ex-proc wrapper below. _GlobalService_ParameterListEvent fills it
    ''' with a clone, and each wrapper reads it right after its
    ''' _CallCreoPDMPScriptEngineViaComService call and then sets it back to Nothing. Two wrapper
    ''' calls running at the same time would overwrite each other's data.
    ''' </summary>
    Private m_Data As IParameterList


    Private Sub _GlobalService_ParameterListEvent(ByVal pParameterList As IParameterList)
        Try
            logStart(2)

            If Not pParameterList Is Nothing Then
                ' A clone is stored so that later changes to the sender's list do not reach
                ' m_Data. Nothing clears a previous result.
                m_Data = pParameterList.clone()
            Else
                m_Data = Nothing
            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Sub


    ''' <summary>
    ''' Runs methodName in the in-proc script engine through the global service and returns when
    ''' it is done. The request holds the fields of pInput, the whole pInput as InputDocument and
    ''' the method as CALLBACKINPUTMETHOD; the answer arrives in m_Data through
    ''' _GlobalService_ParameterListEvent.
    ''' </summary>
    Private Function _CallCreoPDMPScriptEngineViaComService(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument, methodName As String) As Boolean
        _CallCreoPDMPScriptEngineViaComService = False
        Try
            logStart(2)
            Dim globalFC As IFieldCollection = New CFieldCollection()
            If Not pInput.ParameterList Is Nothing Then globalFC.Update(pInput.ParameterList.FieldCollection.clone())
            globalFC.RemoveByName("InputDocument")
            globalFC.AddField("InputDocument", pInput)
            globalFC.RemoveByName("CALLBACKINPUTMETHOD")
            globalFC.AddField("CALLBACKINPUTMETHOD", methodName)

            AddHandler CGlobalService.ParameterListEvent, AddressOf _GlobalService_ParameterListEvent
            Try
                Dim globalService As New CGlobalService()
                globalService.FieldCollection = globalFC
            Finally
                RemoveHandler CGlobalService.ParameterListEvent, AddressOf _GlobalService_ParameterListEvent
            End Try
            _CallCreoPDMPScriptEngineViaComService = True
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Function

    ''' <summary>
    ''' Compares case-insensitively against the names from GetOpenDocuments. A missing list means
    ''' not open.
    ''' </summary>
    Private Function isDocumentAlreadyOpen(ByVal modelFullName As String) As Boolean
        Dim result As Boolean = False

        Dim openDocs As IFieldCollection = xplmCAD.GetOpenDocuments("")
        If Not openDocs Is Nothing Then
            For Each fi As CField In openDocs
                If stringEqualsIgnoreCase(fi.StringValue, modelFullName) Then
                    result = True
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' this function called from several functions of GlobalService can be extended step by step for all view only formats
    ''' If min one model is open in Creo and the function is called for the same model. The model will not be loaded.
    ''' </summary>
    ''' <param name="modelFullName"></param>
    ''' <returns></returns>
    Private Function _CheckFileIsOpenInCreoViewOnly(ByVal modelFullName As String) As Boolean
        Dim result As Boolean = False
        Try
            logStart(2)
            If xplmUtilities Is Nothing Then
                xplmUtilities = New CXPlmUtilities
            End If
            Dim extension As String
            extension = xplmUtilities.GetExtension(modelFullName)
            If Not String.IsNullOrEmpty(extension) Then
                ' Extensions without view-only support fall back to a full load, which still
                ' returns False, so the caller will not remove that model afterwards. An empty
                ' extension loads nothing.
                If supportsViewOnlyLoad(extension) Then
                    If Not isDocumentAlreadyOpen(modelFullName) Then
                        log(4, "LoadViewOnly from Creo Parametric Connector is called.")
                        ' A return of 0 counts as failure and any other value as success, which is
                        ' the only case that returns True.
                        If xplmCAD.LoadViewOnly(modelFullName) = 0 Then
                            log(4, "LoadViewOnly from Creo Parametric Connector returned 0")
                        Else
                            log(4, "LoadViewOnly from Creo Parametric Connector was successful.")
                            result = True
                        End If
                    End If

                Else
                    _CheckFileIsOpenInCreo(modelFullName, True)
                End If
            End If
        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Does nothing when the model is already open. isOpen reports the state before the call, so it
    ''' is False after a load. Every call in this module passes True and thus uses Load; Open is
    ''' reached only with False.
    ''' </summary>
    Private Sub _CheckFileIsOpenInCreo(ByVal modelFullName As String, ByVal onlyLoadIfNotOpen As Boolean, Optional ByRef isOpen As Boolean = False)
        Try
            logStart(2)

            ' check if the model is already open in Creo
            isOpen = isDocumentAlreadyOpen(modelFullName)

            If isOpen = False Then
                ' the model is not open, so we need to open it now
                If onlyLoadIfNotOpen = True Then
                    log(4, "Load from Creo Parametric Connector is called.")
                    xplmCAD.Load(modelFullName, 0)
                    log(4, "Load from Creo Parametric Connector is done.")
                Else

                    log(4, "Open from Creo Parametric Connector is called.")
                    xplmCAD.Open(modelFullName)
                    log(4, "Open from Creo Parametric Connector is done.")
                End If

            End If

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
        End Try
    End Sub

    ''' <summary>
    ''' read all configurations from model 
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Sub GetConfigurations(ByVal pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        ' The caller's handler type is saved here and restored in Finally, so the temporary
        ' setting never outlives this call.
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox
            ' GetModelMember publishes the model's parameter list, and the "Member" structure read
            ' below comes from there.
            Dim resultExProc As Boolean = _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "GetModelMember")
            log(10, $"_CallCreoPDMPScriptEngineViaComService returns = {resultExProc}")

            If resultExProc = True AndAlso Not m_Data Is Nothing Then

                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                pOutput.ParameterList = New CParameterList()
                ' add configurations together with comment

                Dim configDataset As CStructure = Nothing

                ' Save the config structure in both cases.
                If xplmUtilities Is Nothing Then
                    xplmUtilities = New CXPlmUtilities
                End If
                Dim strDisplayGenericTab As String = xplmUtilities.GetProperty("CreoParametricPDMPDisplayGenericTabInDataCard")
                ' With "Always", the generic entry is returned even for models without members.
                ' Otherwise the structure is created only when member data exists, and "generic"
                ' is still its first entry.
                If stringEqualsIgnoreCase(strDisplayGenericTab, "Always") Then
                    configDataset = New CStructure()
                    configDataset.Name = "ModelConfigurationNames"
                    ' add generic first
                    configDataset.FieldCollection.AddField("generic", "generic")
                End If
                log(10, $"GetConfigurations: CreoParametricPDMPDisplayGenericTabInDataCard = {strDisplayGenericTab}")
                If Not m_Data.StructureCollection Is Nothing Then
                    If Not m_Data.StructureCollection.getItemByName("Member") Is Nothing Then
                        ' add configurations together with comment
                        If configDataset Is Nothing Then
                            configDataset = New CStructure()
                            configDataset.Name = "ModelConfigurationNames"
                            ' add generic first
                            configDataset.FieldCollection.AddField("generic", "generic")
                        End If
                        If Not m_Data.StructureCollection.getItemByName("Member").FieldCollection Is Nothing Then
                            For Each fi As CField In m_Data.StructureCollection.getItemByName("Member").FieldCollection
                                log(10, $"GetConfigurations: Adding configuration: Name = {fi.Name}, Value = {fi.StringValue}")
                                ' Name and value of each member are copied as they are, after the
                                ' generic entry.
                                configDataset.FieldCollection.AddField(fi.Name, fi.StringValue)
                            Next
                        End If
                        log(3, $"Configurations-Data: {vbNewLine}{pOutput.ParameterList.toString}")
                    Else
                        log(3, "No member data for GetConfigurations from Creo")
                    End If
                End If

                If Not configDataset Is Nothing Then
                    pOutput.ParameterList.StructureCollection.Add(configDataset)
                End If

            Else
                log(3, "No data returned for GetConfigurations from Creo")
            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' Get all configurations of the model in a list
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Public Sub GetModelMember(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        ' Created before the Try so the Catch can still publish an empty list.
        Dim iGlobal As IGlobalService = New CGlobalService()
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' the necessary information is stored at the GlobalService

            Dim fileFullName As String
            fileFullName = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            Dim traverseOptions As New CTraverseOptions()

            ' check if the file is already open - otherwise if the document is OnLoadTraverseGraph will be invoked and the part list will be processed an additional time
            _CheckFileIsOpenInCreo(fileFullName, True)

            ' Add the custom properties filter in the TraverseOptions
            PrepareCustomPropertiesTraverseFilter(traverseOptions)

            ' A filter is created only when PrepareCustomPropertiesTraverseFilter left none, so
            ' its entries are kept and "GetMemberPerLevel" is appended.
            If traverseOptions.Filter Is Nothing Then traverseOptions.Filter = New CFieldCollection()

            ' Set the "GetMemberPerLevel" filter
            traverseOptions.Filter.AddField("GetMemberPerLevel", "true")

            ' get document
            Dim retDocument As IXPlmDocument
            retDocument = xplmCAD.GetDocument(fileFullName, traverseOptions)
            If Not retDocument Is Nothing Then
                If Not retDocument.ParameterList Is Nothing Then
                    log(3, retDocument.ParameterList)
                    iGlobal.ParameterList = retDocument.ParameterList
                Else
                    ' A document without parameters yields a list holding only ModelFullName.
                    ' GetConfigurations then finds no Member structure.
                    Dim pList As New CParameterList()
                    pList.FieldCollection.AddField("ModelFullName", fileFullName)
                    log(3, pList)
                    iGlobal.ParameterList = pList
                End If
            Else
                Dim pList As New CParameterList()
                iGlobal.ParameterList = pList
                log(3, "GetDocument returns Nothing")
            End If

        Catch ex As Exception

            ' Initialize empty Global-Service
            Dim pList As New CParameterList()
            iGlobal.ParameterList = pList

            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    Public Sub GetActiveConfiguration(ByVal pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            If _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "GetActiveConfig") = True AndAlso Not m_Data Is Nothing Then

                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                pOutput.ParameterList = New CParameterList()
                ' add configurations together with comment
                Dim activeConfig As String
                activeConfig = m_Data.FieldCollection.getItemByName2("ModelActiveConfiguration")
                ' An empty value leaves pOutput with an empty list. Otherwise the whole received
                ' list is handed over, not only this field.
                If String.IsNullOrEmpty(activeConfig) Then
                    log(3, "No data returned for GetActiveConfiguration from Creo")
                Else
                    pOutput.ParameterList = m_Data
                    log(3, $"Active Configuration: {activeConfig}")
                End If
            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    Public Sub GetActiveConfig(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' the necessary information is stored in the GlobalService
            Dim iGlobal As IGlobalService = New CGlobalService()
            Dim pLst As IParameterList = New CParameterList()
            ' The active configuration is always reported as "generic", and the model itself is
            ' not queried.
            pLst.FieldCollection.AddField("ModelActiveConfiguration", "generic")
            iGlobal.ParameterList = pLst


        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' The functions "AttribGet" receives a ParameterList from the Open3d Card and transfers the data
    ''' to Creo for reading the data of the document.
    ''' The Creo solution gives back a ParameterList, which will be packed into a XPlmDocument and will be returned to the Open3d Card.
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Public Sub AttribGet(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            If _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "GetAttributsFromModelForAttribGet") = True AndAlso Not m_Data Is Nothing Then

                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                Dim pDoc As CXPlmDocument = New CXPlmDocument()
                pDoc.ParameterList = New CParameterList()

                ' pOutput's own list stays empty. The data goes into its single child document,
                ' one cloned structure per block.
                pOutput.ParameterList = New CParameterList()
                If Not m_Data.StructureCollection Is Nothing Then
                    For Each str As CStructure In m_Data.StructureCollection
                        Dim st As CStructure = New CStructure()
                        st.Name = str.Name
                        st.FieldCollection = str.FieldCollection.clone()
                        pDoc.ParameterList.StructureCollection.Add(st)
                    Next
                End If
                pOutput.Children = New CXPlmDocumentCollection()
                pOutput.Children.Add(pDoc)
            Else
                log(3, "No data returned for AttribGet from Creo")
            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This functions does the task as the in-process function "AttributeGetfromModel" 
    ''' - but implemented as an ex-proc function.
    ''' </summary>
    ''' <param name="pInput">Data provided by the calling process, i.e. the pIOD, from TDM to Creo</param>
    ''' <param name="pOutput">no data - the same object as provided by the calling process, from Creo to TDM</param>
    Public Sub GetAttributsFromModelForAttribGet(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Dim iGlobal As IGlobalService = New CGlobalService()
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' the necessary information is stored in the GlobalService
            Dim ModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim dataStructureCollection As CStructureCollection = Nothing

            If Not String.IsNullOrEmpty(ModelFullName) Then
                Dim creoResult As IXPlmDocument = Nothing

                Dim traverseOptions As New CTraverseOptions()
                ' True only when this call itself loaded the model view-only. A model that was
                ' already open, or one loaded by the full-load fallback, gives False. Only in the
                ' True case is the model removed again at the end, so models already open stay in
                ' the session.
                Dim blnIsOpen As Boolean = _CheckFileIsOpenInCreoViewOnly(ModelFullName)

                ' Add the custom properties filter in the TraverseOptions
                PrepareCustomPropertiesTraverseFilter(traverseOptions)

                'check if the filter-object is defined
                If traverseOptions.Filter Is Nothing Then traverseOptions.Filter = New CFieldCollection()
                ' Set the "GetMemberPerLevel" filter
                traverseOptions.Filter.AddField("GetMemberPerLevel", "true")


                creoResult = xplmCAD.GetDocument(ModelFullName, traverseOptions)

                ' The early exits remove a model loaded view-only and publish an empty list, as the
                ' end of this Sub does.
                If Not connect(ModelFullName) Then
                    If blnIsOpen Then deleteThisObject(ModelFullName)
                    iGlobal.ParameterList = New CParameterList
                    Exit Sub
                End If

                Dim dataCardVariables As IXPlmDocument = getDataCardVariables(ModelFullName)
                If dataCardVariables Is Nothing Then
                    log(3, "getDataCardVariables returns no result")
                    If blnIsOpen Then deleteThisObject(ModelFullName)
                    iGlobal.ParameterList = New CParameterList
                    Exit Sub
                End If

                Dim tableName As String = String.Empty
                Dim dataCardTable As ITable = Nothing

                If xplmUtilities Is Nothing Then xplmUtilities = New CXPlmUtilities
                Dim Extension As String = xplmUtilities.GetExtension(ModelFullName)
                Dim strModelfullName1 As String = xplmUtilities.GetPathByFullname(ModelFullName)
                ' Both parts are lower-cased, so the lookup key does not depend on the case of
                ' ModelFullName. It has to match the name under which the data-card tables are
                ' kept.
                tableName = String.Format("DataCard_{0}|{1}", strModelfullName1.ToLower(), Extension.ToLower())

                log(3, String.Format("Tablename is:" & "{0}", tableName))
                If Not dataCardVariables.ParameterList Is Nothing AndAlso Not dataCardVariables.ParameterList.TableCollection Is Nothing Then
                    dataCardTable = dataCardVariables.ParameterList.TableCollection.getItemByName(tableName)
                End If


                If Not dataCardTable Is Nothing AndAlso Not dataCardTable.FieldCollectionTable Is Nothing Then
                    If dataCardTable.FieldCollectionTable.Count > 0 Then
                        For Each DataCardTableEntry As CFieldCollection In dataCardTable.FieldCollectionTable

                            Dim variableId As String = String.Empty
                            Dim attributeTableName As String = String.Empty
                            Dim attributeTable As ITable = Nothing

                            variableId = DataCardTableEntry.getItemByName2("VariableID")

                            ' Example: VariableID "17" gives the table "VariableAttributes_17". A
                            ' variable without such a table is skipped without a message.
                            attributeTableName = String.Format("{0}{1}", "VariableAttributes_", variableId)
                            log(3, String.Format("Attributes table name is: {0}", attributeTableName))
                            attributeTable = dataCardVariables.ParameterList.TableCollection.getItemByName(attributeTableName)
                            If Not attributeTable Is Nothing Then
                                'generate attributes structure
                                For Each VariableEntry As CFieldCollection In attributeTable.FieldCollectionTable
                                    Dim blockName As String = String.Empty
                                    Dim attributName As String = String.Empty
                                    blockName = VariableEntry.getItemByName2("BlockName")
                                    attributName = VariableEntry.getItemByName2("AttributeName")

                                    If dataStructureCollection Is Nothing Then dataStructureCollection = New CStructureCollection()

                                    ' we will now get a daten structure for every block name
                                    ' we call the objects "generic"
                                    ' the attributes per component instance


                                    Dim mbsDataStruct As IStructure = dataStructureCollection.getItemByName(blockName)
                                    ' One structure per BlockName, with each attribute added once
                                    ' and an empty value, so repeats across variables collapse.
                                    ' This collection is the request passed to GetProperties for
                                    ' every model below.
                                    If mbsDataStruct Is Nothing Then
                                        mbsDataStruct = New CStructure()
                                        mbsDataStruct.Name = blockName
                                        dataStructureCollection.Add(mbsDataStruct)

                                    End If

                                    If mbsDataStruct.FieldCollection.getItemByName(attributName) Is Nothing Then
                                        mbsDataStruct.FieldCollection.AddField(attributName, "")
                                    End If


                                Next

                            End If


                        Next
                    End If
                End If

                Dim genericModelFullName As KeyValuePair(Of String, String)
                Dim models As Dictionary(Of String, String)
                ' Maps a configuration key to the model's full name. A family-table generic gets
                ' "generic" plus one key per member name; other models get a single "generic" or
                ' "" key. Dictionary.Add throws on a repeated key, for example a member called
                ' "generic", and the Catch then publishes an empty list.
                models = New Dictionary(Of String, String)

                If Not creoResult Is Nothing Then

                    'check if the model-object is a family table
                    If creoResult.ParameterList.FieldCollection.getItemByName2("ModelFactory") = "1" Then


                        If Not creoResult.ParameterList.StructureCollection.getItemByName("Member") Is Nothing Then

                            ' A family table with no members adds nothing, so no properties are
                            ' read for it and pList carries only ModelFullName.
                            If creoResult.ParameterList.StructureCollection.getItemByName("Member").FieldCollection.Count > 0 Then
                                'first add the generic
                                models.Add("generic", creoResult.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

                                'add the instances
                                For Each modelName As CField In creoResult.ParameterList.StructureCollection.getItemByName("Member").FieldCollection

                                    models.Add(modelName.StringValue, creoResult.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

                                Next
                            End If
                        End If
                    Else
                        Dim modelExtension As String
                        modelExtension = String.Empty
                        If creoResult.ParameterList IsNot Nothing AndAlso
                           creoResult.ParameterList.FieldCollection IsNot Nothing Then
                            modelExtension = creoResult.ParameterList.FieldCollection.getItemByName2("ModelExtension")
                        End If
                        If stringEqualsIgnoreCase(xplmUtilities.GetProperty("CreoParametricPDMPDisplayGenericTabInDataCard"), "Always") AndAlso
                            supportsConfiguration(modelExtension) Then
                            models.Add("generic", creoResult.ParameterList.FieldCollection.getItemByName2("ModelFullName"))
                        Else
                            models.Add("", creoResult.ParameterList.FieldCollection.getItemByName2("ModelFullName"))

                        End If
                    End If
                End If

                Dim pList As IParameterList = New CParameterList
                If Not dataStructureCollection Is Nothing Then


                    log(3, String.Format("Data for CAD.GetProperties is: {0}", dataStructureCollection.toString()))

                    pList.FieldCollection.AddField("ModelFullName", ModelFullName)

                    For Each genericModelFullName In models

                        Dim ModelFullNameToGet As String = String.Empty

                        If genericModelFullName.Key.Trim().Length > 0 AndAlso Not genericModelFullName.Key.Equals("generic") Then
                            ' Member files are addressed as member<generic>extension in the
                            ' generic's folder. Example: key "M8" with value "C:\parts\bolt.prt"
                            ' gives "C:\parts\M8<bolt>.prt". SetAttributsFromModelForAttribSet
                            ' builds the same form.
                            ModelFullNameToGet = String.Format("{0}{1}{2}<{3}>{4}", Path.GetDirectoryName(genericModelFullName.Value), Path.DirectorySeparatorChar, genericModelFullName.Key, Path.GetFileNameWithoutExtension(genericModelFullName.Value), Path.GetExtension(genericModelFullName.Value))
                        Else
                            ModelFullNameToGet = genericModelFullName.Value
                        End If

                        xplmCAD.GetProperties(ModelFullNameToGet, dataStructureCollection)
                        For Each struct As CStructure In dataStructureCollection
                            Dim outputStruct As CStructure = New CStructure
                            ' Output structure names carry the key as a prefix, for example
                            ' "M8@TitleBlock" or "generic@TitleBlock", while an empty key leaves
                            ' the block name alone. SetAttributsFromModelForAttribSet reads the
                            ' part before "@" back as the instance to write to.
                            If genericModelFullName.Key.Trim().Length > 0 Then
                                outputStruct.Name = (String.Format("{0}@{1}", genericModelFullName.Key, struct.Name))
                            Else
                                outputStruct.Name = struct.Name
                            End If
                            ' The same request collection is passed to GetProperties for every
                            ' model, so each result is cloned. A plain assignment would make all
                            ' output structures of a block share one field collection.
                            outputStruct.FieldCollection = struct.FieldCollection.clone

                            pList.StructureCollection.Add(outputStruct)

                        Next

                    Next

                End If

                ' force unload of the file after reading

                ' Read the attributes only
                ' Add the attribut structures

                If blnIsOpen Then
                    deleteThisObject(ModelFullName)
                End If

                log(3, "Result data of GetAttributsFromModelForAttribGet:")
                log(3, pList)

                iGlobal.ParameterList = pList
            Else
                If String.IsNullOrEmpty(ModelFullName) Then
                    log(3, "ModelFullName was empty")
                End If

                If Not dataStructureCollection Is Nothing Then
                    log(3, "pInput.ParameterList.FieldCollection.getItemByName(""PropertiesStructure"") was empty")

                End If
            End If

            ' Reached when ModelFullName was empty. It guarantees the global service holds a list,
            ' even an empty one.
            If iGlobal.ParameterList Is Nothing Then
                Dim pList As IParameterList = New CParameterList
                iGlobal.ParameterList = pList
            End If
        Catch ex As Exception

            Dim pList As IParameterList = New CParameterList
            iGlobal.ParameterList = pList

            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' The functions "AttribSet" receives a ParameterList from the Open3d Card and transfers the data
    ''' to Creo for reading the data of the document.
    ''' The Creo solution gives back a ParameterList, which will be packed into a XPlmDocument and will be returned to the Open3d Card.
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Public Sub AttribSet(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            If _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "SetAttributsFromModelForAttribSet") = True AndAlso Not m_Data Is Nothing Then

                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                Dim pDoc As CXPlmDocument = New CXPlmDocument()
                pDoc.ParameterList = New CParameterList()

                pOutput.ParameterList = New CParameterList()
                If Not m_Data.FieldCollection Is Nothing Then
                    pDoc.ParameterList.FieldCollection = m_Data.FieldCollection.clone()
                End If
                pOutput.Children = New CXPlmDocumentCollection()
                pOutput.Children.Add(pDoc)
            Else
                log(3, "No data returned for AttribSet from Creo")
            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This functions does the task as the in-process function "AttributeSet2Model" 
    ''' - but implemented as an ex-proc function.
    ''' </summary>
    ''' <param name="pInput">Data provided by the calling process, i.e. the pIOD, from TDM to Creo</param>
    ''' <param name="pOutput">no data - the same object as provided by the calling process, from Creo to TDM</param>
    Public Sub SetAttributsFromModelForAttribSet(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Dim iGlobal As IGlobalService = New CGlobalService()
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' While the post-copy-all handler runs, no attribute is written, but an empty list is
            ' still published.
            If GetBoolFromStringVal(xplmGlobalService.GetProperty("InPostCopyAllHandler")) Then
                log(3, "The Creo Parametric Post Copy All Handler is running. AttribSet is cancelled here.")
                Dim pList As New CParameterList()
                iGlobal.ParameterList = pList
                Exit Sub
            End If


            ' the necessary information is stored in the GlobalService
            Dim pdoc As CXPlmDocument = CType(pInput.ParameterList.FieldCollection.getItemByName("InputDocument").Value, CXPlmDocument)

            If pdoc Is Nothing Then
                log(3, "No Data on field ""InputDocument!""")
                Exit Sub
            End If

            If Not pdoc.ParameterList Is Nothing Then

                log(3, $"Attrib Set Data for Creo: {vbNewLine}{pdoc.ParameterList.toString()}")
                Dim ModelFullName As String = pdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not pdoc.ParameterList.StructureCollection Is Nothing Then
                    If pdoc.ParameterList.StructureCollection.Count > 0 Then
                        For Each setData As CStructure In pdoc.ParameterList.StructureCollection
                            Dim objectName As String = String.Empty
                            Dim rootName As String = String.Empty
                            Dim blockName As String = String.Empty
                            Dim attributeName As String = String.Empty
                            Dim attributeValue As String = String.Empty

                            objectName = setData.Name

                            attributeName = setData.FieldCollection.getItemByName2("mbsAttribName")
                            attributeValue = setData.FieldCollection.getItemByName2("moValue")
                            ' The part before "@" names the instance. "generic" in any letter
                            ' case, or no "@" at all, writes to the model itself; "M8@TitleBlock"
                            ' writes to member M8. The part after "@" is not used, because the
                            ' attribute is addressed by mbsAttribName only.
                            If objectName.Contains("@") Then
                                blockName = objectName.Split({"@"c}, StringSplitOptions.RemoveEmptyEntries)(0)
                            Else
                                blockName = String.Empty
                            End If

                            If blockName.ToUpper() = "GENERIC" Or blockName.Trim.Length = 0 Then
                                _CheckFileIsOpenInCreo(ModelFullName, True)
                                rootName = ModelFullName
                            Else

                                Dim dirName As String
                                Dim fileExt As String
                                Dim fileNameShort As String
                                Dim fileNameTarget As String

                                dirName = Path.GetDirectoryName(ModelFullName)
                                fileExt = Path.GetExtension(ModelFullName)
                                fileNameShort = Path.GetFileNameWithoutExtension(ModelFullName)

                                fileNameTarget = String.Format("{0}{1}{2}<{3}>{4}", dirName, Path.DirectorySeparatorChar, blockName, fileNameShort, fileExt)

                                log(3, $"Attrib Set for file : {fileNameTarget}")
                                _CheckFileIsOpenInCreo(fileNameTarget, True)
                                rootName = fileNameTarget
                            End If

                            xplmCAD.SetProperty(rootName, attributeName, attributeValue, 0)

                        Next

                    End If
                End If

                ' force unload of the file after reading
                Dim globalData As IParameterList = New CParameterList
                ' The published list stays empty, so AttribSet returns a child document without
                ' fields.
                iGlobal.ParameterList = globalData


                ' Save the file to disc
                CreoLocalSave(ModelFullName)

                Dim creoVersionFullName As String
                ' Order matters here. The model is saved first, then its version name is read and
                ' arranged onto ModelFullName, and only then are the other version files removed.
                ' Only ModelFullName is saved, even when member instances were written. If
                ' GetDocument returns Nothing, the resulting exception is caught and an empty list
                ' is published.
                creoVersionFullName = xplmCAD.GetDocument(ModelFullName, Nothing).ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")

                ArrangeModelFullNameVersionToModelFullName(creoVersionFullName, ModelFullName)

                EliminateCreoVersionFiles(ModelFullName, True)

            End If

        Catch ex As Exception
            Dim pList As IParameterList = New CParameterList
            iGlobal.ParameterList = pList
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    Public Sub RefGetAll(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            log(3, "Transfer from ex-proc function 'RefGetAll' to in-proc function 'GetAllReferences'")
            Dim resultExProc As Boolean
            resultExProc = _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "GetAllReferences")
            log(3, $"Back from in-proc function 'GetAllReferences'. Result: {resultExProc.ToString}")
            ' pOutput must already exist here, because it is dereferenced before any Nothing
            ' check. With no result, the caller gets an empty Children collection.
            pOutput.Children = New CXPlmDocumentCollection()

            If resultExProc = True AndAlso Not m_Data Is Nothing Then

                log(3, "m_Data defined")
                Dim fld As IField
                fld = m_Data.FieldCollection.getItemByName("RefGetAll-Result")
                If Not fld Is Nothing Then
                    log(3, "RefGetAll-Result within m_Data defined")
                    Dim pdoc As IXPlmDocument = CType(fld.Value, IXPlmDocument)
                    If Not pdoc Is Nothing Then
                        If Not pdoc.Children Is Nothing Then
                            log(3, $"Top-level Element has {pdoc.Children.Count.ToString} Children")
                        End If
                        pOutput.Children.Add(pdoc)
                    Else
                        log(3, "No XPlmDocument within RefGetAll-Result")
                    End If
                Else
                    log(3, "No data within RefGetAll-Result")
                End If
            Else
                log(3, "No data returned for RefGetAll from Creo")
            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This functions does the task as the in-process function "GetListOfReferences()" 
    ''' - but implemented as an ex-proc function.
    ''' </summary>
    ''' <param name="pInput">Data provided by the calling process, i.e. the pIOD, from TDM to Creo</param>
    ''' <param name="pOutput">no data - the same object as provided by the calling process, from Creo to TDM</param>
    Public Sub GetAllReferences(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Dim iGlobal As IGlobalService = New CGlobalService()
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            If pInput Is Nothing OrElse pInput.ParameterList Is Nothing Then
                log(3, $"No input data for GetAllReferences")
                Exit Sub
            End If

            log(3, $"GetAllReferences for Creo: {vbNewLine}{pInput.ParameterList.toString}")
            Dim ModelFullName As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If String.IsNullOrEmpty(ModelFullName) Then
                log(3, $"No ModelFullName within input data for GetAllReferences")
                Exit Sub
            End If

            ' Ein etwaiges Min-Objekt für die Datei ist in diesem Moment 
            ' im Creo-Cache nicht mehr vorhanden, da der Cache unmittelbar 
            ' nach dem Aufruf der Extraktionsfunktion geleert wird.

            _CheckFileIsOpenInCreo(ModelFullName, True)

            ' Calculate traverse of the model and store information in Creo Global Storage
            ' Store traversed information in buffer global
            Dim iRoot As IXPlmDocument = DoTraverseModel(ModelFullName, TraverseMode.Full)
            If iRoot Is Nothing Then
                log(g_LogLevel_BugTracing, "TraverseModel produced Nothing")
                ' The Catch below publishes an empty list for this case.
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If
            log(g_LogLevel_BugTracing, "TraverseModel finished")

            If Not connect(ModelFullName) Then Exit Sub

            ' --- IOD Daten anpassen und in das GLOBAL SERVICE bereitstellen
            Dim CacheField As String
            Dim ModelType2 As String = iRoot.ParameterList.FieldCollection.getItemByName2("ModelType2")
            CacheField = "true"
            ' Parts get "false" and all other model types get "true". The value is handed to
            ' adaptTraverseModelResult as the caching field.
            If stringEqualsIgnoreCase(ModelType2, "PRT") Then
                CacheField = "false"
            End If
            adaptTraverseModelResult(iRoot, CacheField, True)
            log(g_LogLevel_BugTracing, "Caching field Is added")

            If Not iRoot Is Nothing Then
                Dim pList As IParameterList = New CParameterList
                If Not iRoot.ParameterList Is Nothing Then
                    Dim fldCol As IFieldCollection = New CFieldCollection
                    ' The whole traversed document travels as the value of one field, which
                    ' RefGetAll unpacks from "RefGetAll-Result".
                    fldCol.AddField("RefGetAll-Result", iRoot)
                    pList.FieldCollection = fldCol
                Else
                    pList.FieldCollection.AddField("ModelFullName", ModelFullName)
                End If
                log(3, "Data provided by in-proc function 'GetAllReferences'")
                iGlobal.ParameterList = pList
            End If


        Catch ex As Exception
            errorhandler(ex)
            Dim pList As IParameterList = New CParameterList
            iGlobal.ParameterList = pList
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    Public Sub RefSetPath(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' unfortunately "RefSetPath" provides a list of data (table)
            ' this can be read and maniuplated via "ParameterList" by not via ".Data.PropertyTable.Property[..].Value" 
            ' what we do here is:
            ' - Read the ParameterList from pInput.Data.PropertyTable.Property
            ' - Store it to creo variables in the in-proc function "RefSetPath2" (Note, that there the method "getModelPropertiesTable" is used to read from PDMPC to Creo)
            ' - Write data from Creo back to IOD in the in-proc function "RefSetPath2" (Note, that there the method "setModelPropertiesTable" is used to write from Creo to PDMPC )
            ' - Pass back to pOutput.Data.PropertyTable.Property (Note, that there the method "getModelPropertiesTable" is used to read from PDMPC to Creo)
            log(3, "Transfer from ex-proc function 'RefSetPath' to in-proc function 'RefSetPathInternal'")
            Dim resultValue As Boolean = _
          _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "RefSetPathInternal")
            log(3, $"Back from in-proc function 'RefSetPathInternal'. Result: {resultValue.ToString}")
            pOutput.Children = New CXPlmDocumentCollection()

            ' RefSetPathInternal publishes an empty list on every path that completes, so the
            ' child document normally carries no fields. The effect of this call lies in the file
            ' and session changes.
            If resultValue = True AndAlso Not m_Data Is Nothing Then
                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                Dim pDoc As CXPlmDocument = New CXPlmDocument()
                pDoc.ParameterList = New CParameterList()

                pOutput.ParameterList = New CParameterList()
                ' retrieve the FieldCollection from  the global data
                ' this is loaded via the event
                If Not m_Data.FieldCollection Is Nothing Then
                    pDoc.ParameterList.FieldCollection = m_Data.FieldCollection.clone
                End If
                ' now return the document
                pOutput.Children = New CXPlmDocumentCollection()
                pOutput.Children.Add(pDoc)
            Else

                log(3, "No data returned for RefSetPath from Creo")

            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This functions does the Task as the exec-proc function RefSetPath 
    ''' - but implemented as an in-proc function.
    ''' </summary>
    ''' <param name="pInput">In this case: data are passed not by ParameterList from TDM to Creo, but via Creo global storage</param>
    ''' <param name="pOutput">no data - the same object as provided by the calling process, from Creo to TDM</param>
    Public Sub RefSetPathInternal(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Dim iGlobal As IGlobalService = New CGlobalService()
        Dim inputDocumentName As String
        Dim childrenDocumentCollection As IXPlmDocumentCollection
        Dim fileIsOpenInCreo As Boolean = False
        Dim fileIsReadOnly As Boolean = False

        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            ' During a Creo rename the references are already handled, so nothing is changed here.
            ' An empty list is still published for the waiting caller.
            If GetBoolFromStringVal(xplmGlobalService.GetProperty("InRename")) Then
                log(3, "The Creo Parametric Rename command is handling everything correctly. No action wihtin RefSetPath is required.")
                Dim emptyList As New CParameterList()
                iGlobal.ParameterList = emptyList
                Exit Sub
            End If


            If pInput Is Nothing OrElse pInput.ParameterList Is Nothing Then
                log(3, $"No input data for RefSetPathInternal")
                Exit Sub
            End If


            log(3, $"RefSetPathInternal for Creo: {vbNewLine}{pInput.ParameterList.toString}")

            Dim pdoc As CXPlmDocument = CType(pInput.ParameterList.FieldCollection.getItemByName("InputDocument").Value, CXPlmDocument)

            If pdoc Is Nothing Then
                log(3, "No Data on field ""InputDocument!""")
                Exit Sub
            End If
            If pdoc Is Nothing OrElse pdoc.ParameterList Is Nothing Then
                log(3, $"No input data for RefSetPathInternal")
                Exit Sub
            End If


            log(3, $"RefSetPathInternal for Creo: {vbNewLine}{pdoc.ParameterList.toString}")
            inputDocumentName = pdoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            If String.IsNullOrEmpty(inputDocumentName) Then
                log(3, $"No ModelFullName within input data for RefSetPathInternal")
                Exit Sub
            End If

            log(3, "Delete " & inputDocumentName & " from Creo cache")
            ' The parent is removed from the session before any child is copied or renamed. When
            ' children are present, the open check further down loads it again, and the
            ' asynchronous reload is used only if it is still open there.
            deleteThisObject(inputDocumentName)

            childrenDocumentCollection = pdoc.Children

            If Not childrenDocumentCollection Is Nothing AndAlso childrenDocumentCollection.Count > 0 Then

                ' Collect first the information, where a rename is really necessary (not scince compare is done not case-sensitiv).
                ' It may be wasted to change the case, if read/write access must be granted. Note: We will need it.
                ' We need also a Dictionary from the File-System-ID to the Renamed File. In the follosing operation the the File-System-ID is 
                ' no more available

                Dim filesToChangeCase As Dictionary(Of String, String)
                Dim filesWithoutReadonly As Dictionary(Of String, Boolean)  ' true means that readonly is granted
                filesToChangeCase = New Dictionary(Of String, String)
                filesWithoutReadonly = New Dictionary(Of String, Boolean)

                log(3, "Collect objects, where a rename is necessary")
                For Each childToRename As IXPlmDocument In childrenDocumentCollection

                    Dim refId As String
                    Dim filePath As String

                    Dim nameFromRefId As String
                    Dim nameFromPath As String
                    Dim reset As Boolean
                    Dim dirFromPath As String

                    reset = False


                    refId = childToRename.ParameterList.FieldCollection.getItemByName2("mpbRefId")
                    filePath = childToRename.ParameterList.FieldCollection.getItemByName2("mbsPath")

                    If xplmUtilities Is Nothing Then xplmUtilities = New CXPlmUtilities
                    nameFromRefId = xplmUtilities.GetNameByPath(refId)
                    nameFromPath = xplmUtilities.GetNameByPath(filePath)
                    Dim dirFromRefId As String
                    dirFromRefId = xplmUtilities.GetPathByFullname(refId)
                    dirFromPath = xplmUtilities.GetPathByFullname(filePath)

                    ' Names are compared case-insensitively, so a reference that differs from the
                    ' file name only in letter case gets no copy and no rename. For a differing
                    ' name, the file is copied into its own folder under the name the parent
                    ' references. The second loop loads that copy and renames it in the session to
                    ' the real path, so the parent's reference follows.
                    If Not stringEqualsIgnoreCase(nameFromRefId, nameFromPath) Then
                        Dim renameValue As String

                        ' This object is to rename.
                        ' do we need readonly access?

                        If xplmUtilities.FileAccess(filePath, 6) = False Then
                            ' at least write access (6 = write+read)
                            Dim fi As New FileInfo(filePath)
                            ' Read-only is cleared only when write access is missing, and reset =
                            ' True records that. The second loop uses the flag to set read-only
                            ' again, so files that were writable before stay writable.
                            fi.IsReadOnly = False
                            reset = True
                        End If

                        ' Keys are lower-cased paths, so the lookups in the second loop match
                        ' whatever the case. When several children share a path, only the first
                        ' entry is kept.
                        If filesWithoutReadonly.ContainsKey(filePath.ToLower) = False Then
                            filesWithoutReadonly.Add(filePath.ToLower, reset)
                        End If

                        ' and another change of file system ID:
                        renameValue = Path.Combine(dirFromPath, nameFromRefId)
                        xplmUtilities.FileCopy(filePath, renameValue)

                        If Not filesToChangeCase.ContainsKey(filePath.ToLower) Then
                            filesToChangeCase.Add(filePath.ToLower, renameValue)
                        End If

                    End If
                Next
                log(3, "Number of collected objects: " & filesToChangeCase.Count.ToString)

                ' is the Parent Loaded in Creo???
                ' for now regard this as a hard error


                Dim creoResult2 As IXPlmDocument
                ' REF_SET_PATH is the point in time between before and after - check, if the root (=parent) is
                ' open.
                _CheckFileIsOpenInCreo(inputDocumentName, True, fileIsOpenInCreo)
                ' isOpen reports the state before the call. True means the parent stayed open
                ' despite the delete above and Load was skipped, so the file is handed to the
                ' asynchronous reload instead.
                If fileIsOpenInCreo Then
                    log(3, $"This should not happen: Model ""{inputDocumentName}"" is open in CAD => operation in sync not possible")
                    log(3, "Asychronously load the parent file")
                    ReloadFileInCreoAsyn(inputDocumentName, inputDocumentName, True)
                    log(3, "Asychronously load done")
                End If

                ' Mode 6 is read plus write, as the first loop notes. The parent must be writable
                ' for the saves in the loop, and fileIsReadOnly remembers to restore read-only at
                ' the end.
                If Not xplmUtilities.FileAccess(inputDocumentName, 6) Then    ' test for Access write+read ot the file
                    log(3, "Make file " & inputDocumentName & " writable")
                    Dim fi As New FileInfo(inputDocumentName)
                    fi.IsReadOnly = False
                    fileIsReadOnly = True
                End If

                For Each childToRename As IXPlmDocument In childrenDocumentCollection

                    ' We will use delete-and-insert REF_SET_PATH is the point in time between before and after - check, if the root (=parent) is
                    ' open.

                    Dim refId As String
                    Dim filePath As String
                    Dim renamedFilename As String
                    renamedFilename = String.Empty

                    refId = childToRename.ParameterList.FieldCollection.getItemByName2("mpbRefId")
                    filePath = childToRename.ParameterList.FieldCollection.getItemByName2("mbsPath")

                    ' check the list of files to change case of the filename (and the path of the file)
                    If filesToChangeCase.ContainsKey(filePath.ToLower) Then
                        renamedFilename = filesToChangeCase(filePath.ToLower)
                    End If

                    If renamedFilename.Trim.Length > 0 Then

                        ' it is far from sufficient to use Load as done before - synchronizing the file
                        ' system id with that of the parent occurs not only on inserting this reference,
                        ' but on loading the parent file


                        xplmCAD.Load(renamedFilename, 0)
                        Try
                            log(3, "Reference change ahead")
                            ' Rename failures are logged and swallowed so the remaining children
                            ' are still processed. The temporary copy is removed either way.
                            xplmCAD.Rename(renamedFilename, filePath, True)
                            log(3, "Reference is changed from " & renamedFilename & " to " & filePath)
                        Catch ex As Exception
                            log(3, "Exception during Rename: " & ex.ToString)
                        End Try
                        xplmUtilities.FileRemove(renamedFilename)
                    End If

                    log(3, "Save father to hard disk")

                    ' The parent is saved once per child, also for children that needed no rename,
                    ' so the file on disk reflects every rename done so far.
                    xplmCAD.Save(inputDocumentName)

                    ' possibly reset the readonly state
                    If filesWithoutReadonly.ContainsKey(filePath.ToLower) Then
                        Try
                            If filesWithoutReadonly(filePath.ToLower) Then
                                ' reset the read-only-state of the referenced file
                                log(3, $"Revoke write access from file {filePath}")
                                Dim fi As New FileInfo(filePath)
                                fi.IsReadOnly = True
                            End If
                        Catch ex As Exception
                            log(3, ex.ToString)
                        End Try
                    End If

                    ' Runs for every child, renamed or not.
                    EliminateCreoVersionFiles(filePath, True)

                Next

                ' The version name has to be read while the parent is still in the session,
                ' because deleteThisObject on the next line removes it.
                creoResult2 = xplmCAD.GetDocument(inputDocumentName, Nothing)

                ' Delete the duplicated rootfile
                deleteThisObject(inputDocumentName)


                If Not creoResult2 Is Nothing Then
                    Dim creoVersionFullName As String
                    creoVersionFullName = creoResult2.ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")
                    ArrangeModelFullNameVersionToModelFullName(creoVersionFullName, inputDocumentName)
                End If

                ' Only when read-only was cleared above.
                If fileIsReadOnly Then
                    log(3, "Make file " & inputDocumentName & " read-only again")
                    Dim fi As New FileInfo(inputDocumentName)
                    fi.IsReadOnly = True
                    fileIsReadOnly = True
                End If

                EliminateCreoVersionFiles(inputDocumentName, True)

            End If

            ' Initialize empty Global-Service
            Dim pList As IParameterList = New CParameterList
            iGlobal.ParameterList = pList


        Catch ex As Exception
            ' Initialize empty Global-Service
            Dim pList As IParameterList = New CParameterList
            iGlobal.ParameterList = pList

            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This function returns a model’s instance or family table information 
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Public Sub GetRefConfigInfo(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            log(3, "Transfer from ex-proc function 'GetRefConfigInfo' to in-proc function 'GetConfigInfo'")
            Dim resultExProc As Boolean
            resultExProc = _CallCreoPDMPScriptEngineViaComService(pInput, pOutput, "GetConfigInfo")
            log(3, $"Back from in-proc function 'GetRefConfigInfo'. Result: {resultExProc.ToString}")

            If resultExProc = True AndAlso Not m_Data Is Nothing Then

                log(3, "m_Data defined")
                ' first-level document, if necessary with sub-documents is now complete
                ' arrange it in the correct way in the output-parameter

                If pOutput Is Nothing Then pOutput = New CXPlmDocument()
                pOutput.ParameterList = New CParameterList()
                Dim fld As IField
                fld = m_Data.FieldCollection.getItemByName("GetRefConfigInfo-Result")
                If Not fld Is Nothing Then
                    log(3, "GetRefConfigInfo-Result within m_Data defined")
                    Dim fldcol As IXPlmDocumentCollection = CType(fld.Value, IXPlmDocumentCollection)
                    If Not fldcol Is Nothing Then
                        ' This loop only writes log lines. It is skipped when comLog is Nothing or
                        ' disabled, since a Nothing result of ?. counts as False in an If.
                        If comLog?.Enabled Then
                            For Each doc As IXPlmDocument In fldcol
                                log(10, $"Parent Info: ModelFullName = {doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")}, Parent configuration = {doc.ParameterList.FieldCollection.getItemByName2("ModelConfiguration")}")
                                If Not doc.Children Is Nothing Then
                                    For Each child As IXPlmDocument In doc.Children
                                        log(10, $"Child Info: ModelName = {child.ParameterList.FieldCollection.getItemByName2("ModelName")}, ModelFullName = {child.ParameterList.FieldCollection.getItemByName2("ModelFullName")}, Configuration = {child.ParameterList.FieldCollection.getItemByName2("ModelConfiguration")}, {Environment.NewLine}, IsSuppressed = {child.ParameterList.FieldCollection.getItemByName2("ModelIsSuppressed")}, IsExcludedFromBOM = {child.ParameterList.FieldCollection.getItemByName2("ModelIsExcludedFromBom")}")
                                    Next
                                End If
                            Next
                        End If
                        ' The received collection is handed over as is, with one document per
                        ' model or configuration from GetConfigInfo.
                        pOutput.Children = fldcol
                    Else
                        log(3, "No XPlmDocument within GetRefConfigInfo-Result")
                    End If
                Else
                    log(3, "No data within GetRefConfigInfo-Result")
                End If

            Else

                log(3, "No data returned for GetRefConfigInfo from Creo")

            End If
            m_Data = Nothing

        Catch ex As Exception
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    ''' <summary>
    ''' This function returns a model’s instance or family table information 
    ''' </summary>
    ''' <param name="pInput"></param>
    ''' <param name="pOutput"></param>
    Public Sub GetConfigInfo(ByRef pInput As CXPlmDocument, ByRef pOutput As CXPlmDocument)
        Dim errHandler As Long = errorHandlerType
        Dim iGlobal As IGlobalService = New CGlobalService()
        Try
            logStart(2)
            errorHandlerType = 1 ' do not use MessageBox

            If pInput Is Nothing OrElse pInput.ParameterList Is Nothing Then
                log(3, $"No input data for GetConfigInfo")
                Exit Sub
            End If

            log(3, $"GetConfigInfo for Creo: {vbNewLine}{pInput.ParameterList.toString}")

            ' Entries are added in this order: the model itself, then optionally the active
            ' configuration or one copy per member.
            Dim resultScan As IXPlmDocumentCollection = New CXPlmDocumentCollection
            Dim fileFullNameToCheck As String = pInput.ParameterList.FieldCollection.getItemByName2("ModelFullName")

            If String.IsNullOrEmpty(fileFullNameToCheck) Then
                log(6, $"No ModelFullName within input data for GetConfigInfo")
                Exit Sub
            End If

            ' check if the file is already open - otherwise if the document is OnLoadTraverseGraph will be invoked and the part list will be processed an additional time
            _CheckFileIsOpenInCreo(fileFullNameToCheck, True)

            Dim iXPlmDoc As IXPlmDocument = traverseModelForConfigInfo(fileFullNameToCheck)

            Dim CreoResult As IXPlmDocument = GetConfigInfoForModelFullname(fileFullNameToCheck, iXPlmDoc)
            If Not CreoResult Is Nothing Then
                resultScan.Add(CreoResult)
            End If

            ' Retrieve the value of xplmUtilities.GetProperty("CreoParametricPDMPRetrieveConfigurationStructure")
            If xplmUtilities Is Nothing Then
                xplmUtilities = New CXPlmUtilities
            End If
            Dim strRetrieveConfigurationStructure As String = xplmUtilities.GetProperty("CreoParametricPDMPRetrieveConfigurationStructure")

            ' With "GenericAndActiveConfiguration", a second entry is added for the file named in
            ' CurrentConfigurationFileName, traversed the same way.
            If stringEqualsIgnoreCase(strRetrieveConfigurationStructure, "GenericAndActiveConfiguration") AndAlso
                Not String.IsNullOrEmpty(CurrentConfigurationFileName) Then
                fileFullNameToCheck = CurrentConfigurationFileName
                Dim iXPlmDocStruct As IXPlmDocument = traverseModelForConfigInfo(fileFullNameToCheck)
                Dim CreoResultStruct As IXPlmDocument = GetConfigInfoForModelFullname(fileFullNameToCheck, iXPlmDocStruct)
                If Not CreoResultStruct Is Nothing Then
                    resultScan.Add(CreoResultStruct)
                End If
            End If

            'Documents for each config can be returned
            'This part should only be done if the traversed model was a concrete config like "model.asm<conf>"
            If stringEqualsIgnoreCase(strRetrieveConfigurationStructure, "GenericOnlyButUseItForAllConfigurations") AndAlso
                Not iXPlmDoc.ParameterList.StructureCollection Is Nothing AndAlso
                Not iXPlmDoc.ParameterList.StructureCollection.getItemByName("Member") Is Nothing AndAlso
                Not iXPlmDoc.ParameterList.StructureCollection.getItemByName("Member").FieldCollection Is Nothing Then

                ' With "GenericOnlyButUseItForAllConfigurations", the first result is copied once
                ' per member and only ModelConfiguration is replaced by the member name, so every
                ' member reports the generic's children. A copy without that field is added
                ' unchanged.
                For Each fi As CField In iXPlmDoc.ParameterList.StructureCollection.getItemByName("Member").FieldCollection
                    Dim newXPlmDoc As IXPlmDocument = CreoResult.clone
                    Dim configField As IField = newXPlmDoc.ParameterList.FieldCollection.getItemByName("ModelConfiguration")
                    If Not configField Is Nothing Then
                        configField.Value = fi.StringValue
                    End If
                    resultScan.Add(newXPlmDoc)
                Next
            End If


            Dim resultList As IParameterList = New CParameterList
            Dim resultFieldCollection As IFieldCollection = New CFieldCollection
            resultFieldCollection.AddField("GetRefConfigInfo-Result", resultScan)
            resultList.FieldCollection = resultFieldCollection


            log(3, "Data provided by in-proc function 'GetConfigInfo'")
            iGlobal.ParameterList = resultList


        Catch ex As Exception
            Dim resultList As IParameterList = New CParameterList
            ' initialize global storage - empty, in order to delete from a previous invocation of GetConfigInfo
            iGlobal.ParameterList = resultList
            errorhandler(ex)
        Finally
            logEnd(2)
            errorHandlerType = errHandler  ' reset errorHandlerType in every case
        End Try
    End Sub

    Private Function traverseModelForConfigInfo(ByVal mfn As String) As IXPlmDocument
        Try
            logStart(7)
            ' Calculate traverse of the model and store information in Creo Global Storage
            ' Store traversed information in buffer global
            ' Ein etwaiges Min-Objekt für die Datei ist in diesem Moment 
            ' im Creo-Cache nicht mehr vorhanden, da der Cache unmittelbar 
            ' nach dem Aufruf der Extraktionsfunktion geleert wird.
            Dim iRoot As IXPlmDocument = DoTraverseModel(mfn, TraverseMode.ConfigurationSpecific)
            ' The thrown exception is caught a few lines down, so callers receive Nothing after
            ' errorhandler has run.
            If iRoot Is Nothing OrElse iRoot.ParameterList Is Nothing Then
                log(6, "TraverseModel produced Nothing")
                Throw New ApplicationException(GetResourceText("0037", ""))
            End If
            log(g_LogLevel_Debug, "TraverseModel finished")
            Return iRoot
        Catch ex As Exception
            errorhandler(ex)
            Return Nothing
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Builds one document for mfn with ModelFullName and ModelConfiguration, plus one child
    ''' document per referenced model. Any exception goes to errorhandler and Nothing is returned,
    ''' so GetConfigInfo adds no entry for it.
    ''' </summary>
    Private Function GetConfigInfoForModelFullname(ByVal mfn As String, ByVal iRoot As IXPlmDocument) As IXPlmDocument
        Try
            logStart(4)
            If String.IsNullOrEmpty(mfn) Then
                log(6, $"No ModelFullName within input data for GetConfigInfo")
                Return Nothing
            End If

            Dim fileFullNameToCheck As String = mfn
            ' check if the file is already open - otherwise if the document is OnLoadTraverseGraph will be invoked and the part list will be processed an additional time
            _CheckFileIsOpenInCreo(fileFullNameToCheck, True)

            If Not connect(mfn) Then Return Nothing

            adaptTraverseModelResult(iRoot, Nothing, True) ' - iRoot holds also the data for all children

            Dim creoResult As IXPlmDocument
            creoResult = New CXPlmDocument()
            creoResult.ParameterList = New CParameterList()
            creoResult.ParameterList.FieldCollection = New CFieldCollection()

            Dim modelFullNameGeneric As String = ""
            ' A family-table member is reported under the generic's full name, with the member
            ' name as its configuration. For any other model, modelFullNameGeneric stays empty.
            If GetBoolFromStringVal(iRoot.ParameterList.FieldCollection.getItemByName2("ModelMember")) Then
                Dim modelConfigVal As String
                modelConfigVal = iRoot.ParameterList.FieldCollection.getItemByName2("ModelMemberName")
                creoResult.ParameterList.FieldCollection.AddField("ModelConfiguration", modelConfigVal)
                modelFullNameGeneric = iRoot.ParameterList.FieldCollection.getItemByName2("ModelGenericFullName")
                creoResult.ParameterList.FieldCollection.AddField("ModelFullName", modelFullNameGeneric)
            Else
                creoResult.ParameterList.FieldCollection.AddField("ModelFullName", mfn)
                ' A model with members is a generic and is reported as "generic". Without members
                ' it is "generic" only when the generic tab is always shown, and empty otherwise.
                ' Without a structure collection, no ModelConfiguration field is added at all.
                Dim iStructureCollection As IStructureCollection = iRoot.ParameterList.StructureCollection
                If Not iStructureCollection Is Nothing Then
                    Dim iStructure As IStructure = iStructureCollection.getItemByName("Member")
                    If Not iStructure Is Nothing AndAlso
                        Not iStructure.FieldCollection Is Nothing AndAlso
                        iStructure.FieldCollection.Count > 0 Then
                        creoResult.ParameterList.FieldCollection.AddField("ModelConfiguration", "generic")
                    Else
                        If xplmUtilities Is Nothing Then
                            xplmUtilities = New CXPlmUtilities
                        End If
                        If stringEqualsIgnoreCase(xplmUtilities.GetProperty("CreoParametricPDMPDisplayGenericTabInDataCard"), "Always") Then
                            creoResult.ParameterList.FieldCollection.AddField("ModelConfiguration", "generic")
                        Else
                            creoResult.ParameterList.FieldCollection.AddField("ModelConfiguration", "")
                        End If
                    End If
                End If
            End If

            creoResult.Children = New CXPlmDocumentCollection()
            ' Only direct children of iRoot are listed; deeper levels are not visited here.
            traverseDocumentChildrenAndAddConfiugrations(iRoot, modelFullNameGeneric, creoResult.Children)

            Return creoResult
        Catch ex As Exception
            errorhandler(ex)
            Return Nothing
        Finally
            logEnd(4)
        End Try
    End Function

    ''' <summary>
    ''' For each direct child, writes one document with ModelFullName, ModelName,
    ''' ModelConfiguration, ModelIsSuppressed and ModelIsExcludedFromBom. The two flags are always
    ''' "1" or "0".
    ''' </summary>
    Private Sub traverseDocumentChildrenAndAddConfiugrations(ByVal iDoc As IXPlmDocument,
                                                             ByVal modelFullNameGeneric As String,
                                                             ByVal resultList As IXPlmDocumentCollection)

        If Not iDoc Is Nothing AndAlso Not iDoc.Children Is Nothing Then
            For Each child As IXPlmDocument In iDoc.Children
                Dim configuration As String = child.ParameterList.FieldCollection.getItemByName2("ModelConfig")
                ' The prefix is matched in any letter case.
                If Not String.IsNullOrEmpty(configuration) AndAlso
                    configuration.StartsWith("PROE-EXT-", True, Nothing) Then
                    ' traversed a Pro/E family table member
                    Continue For
                End If

                Dim modelFullNameConfig As String
                modelFullNameConfig = child.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                ' When the root is a member, a child with the generic's full name is left out,
                ' because the root entry already carries that name. The comparison ignores case.
                If Not String.IsNullOrEmpty(modelFullNameGeneric) AndAlso stringEqualsIgnoreCase(modelFullNameConfig, modelFullNameGeneric) Then
                    Continue For
                End If

                Dim configInfoDoc As IXPlmDocument
                configInfoDoc = New CXPlmDocument()
                configInfoDoc.ParameterList = New CParameterList()
                Dim fi As IFieldCollection = New CFieldCollection()
                fi.AddField("ModelFullName", modelFullNameConfig)
                If xplmUtilities Is Nothing Then
                    xplmUtilities = New CXPlmUtilities
                End If
                Dim strFname As String = xplmUtilities.GetNameByPath(modelFullNameConfig)
                fi.AddField("ModelName", strFname)
                Dim strConfiguration As String = ""
                'determine the member name if the model is a family table member
                If GetBoolFromStringVal(child.ParameterList.FieldCollection.getItemByName2("ModelMember")) Then
                    strConfiguration = child.ParameterList.FieldCollection.getItemByName2("ModelMemberName")
                Else
                    Dim iStructureCollection As IStructureCollection = child.ParameterList.StructureCollection

                    If Not iStructureCollection Is Nothing Then
                        Dim iStructure As IStructure = iStructureCollection.getItemByName("Member")
                        If Not iStructure Is Nothing AndAlso
                        Not iStructure.FieldCollection Is Nothing AndAlso
                        iStructure.FieldCollection.Count > 0 Then
                            strConfiguration = "generic"
                        Else
                            If stringEqualsIgnoreCase(xplmUtilities.GetProperty("CreoParametricPDMPDisplayGenericTabInDataCard"), "Always") Then
                                strConfiguration = "generic"
                            End If
                        End If
                    End If
                End If
                fi.AddField("ModelConfiguration", strConfiguration)
                Dim isSuppressed As String = child.ParameterList.FieldCollection.getItemByName2("ModelIsSuppressed")
                Dim isFamTabSuppressed As String
                isFamTabSuppressed = child.ParameterList.FieldCollection.getItemByName2("ModelFamTabSuppressed")
                ' Suppression in the model or in the family table both count as "1".
                If GetBoolFromStringVal(isSuppressed) Or
                    GetBoolFromStringVal(isFamTabSuppressed) Then
                    fi.AddField("ModelIsSuppressed", "1")
                Else
                    fi.AddField("ModelIsSuppressed", "0")
                End If
                ' Reads "ModelExcludeFromBom" but writes "ModelIsExcludedFromBom".
                ' GetRefConfigInfo reads the latter name, so the two names are not
                ' interchangeable.
                If GetBoolFromStringVal(child.ParameterList.FieldCollection.getItemByName2("ModelExcludeFromBom")) Then
                    fi.AddField("ModelIsExcludedFromBom", "1")
                Else
                    fi.AddField("ModelIsExcludedFromBom", "0")
                End If
                configInfoDoc.ParameterList.FieldCollection = fi
                resultList.Add(configInfoDoc)
            Next
        End If
    End Sub

End Module
