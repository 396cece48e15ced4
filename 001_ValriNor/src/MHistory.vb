' Lets the user put an earlier vault version, or the latest one, of a Creo model into the session.
' getVersion and getLatestVersion take the first selected component or the active document, then
' connect. They query the file's details and stop early for unknown files or models opened more
' than once. Each then sends a PLM transaction built from transactionXmlFile: a history request
' whose chosen Version is copied into the document, or a fixed Version of "0". The model is
' reloaded in Creo only when the result reports retrieved files, a CAD-side modification, or a
' version file found beforehand.
Imports System.Runtime.InteropServices
Imports XPlmCreoParametricConnector
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports System.IO

Module MHistory

  ''' <summary>
  ''' Determines a user-selected version and raises a checkout request to the get version transaction
  ''' </summary>
  ''' <returns>Success</returns>
  ''' <remarks>
  ''' </remarks>
  Function getVersion() As Boolean
    ' ret becomes True only at the end of the Try block. Any exception goes to errorhandler and
    ' the call returns False, and Finally still runs logEnd on every early Return.
    Dim ret As Boolean = False
    Try
      logStart(2)
      Dim modelFullName As String = String.Empty
      Dim selectedComponents As XPlmComDataTypes.IXPlmDocumentCollection = xplmCAD.GetSelectedComponents()
      ' When components are selected, only the first one is used (the collection is indexed from
      ' 1). With no selection, the active document is used instead.
      If selectedComponents Is Nothing OrElse selectedComponents.Count < 1 Then
        modelFullName = xplmCAD.GetActiveDocument()
      Else
        modelFullName = selectedComponents(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
      End If
      Dim aDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(modelFullName)
      If aDoc Is Nothing Then
        log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
        ActivateCreoParametricWindow(modelFullName)
        Return False
      End If
      Dim strFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
      ' Connects using the full name stored on the vault document, not the selected path. On
      ' failure it returns False without reactivating the Creo window.
      If Not connect(strFullName) Then
        ret = False
        Return ret
      End If
      ' The version file check runs before EliminateCreoVersionFiles, so versionFileExisted
      ' reflects the state before that call.
      Dim versionFileExisted As Boolean = False
      Dim versionFileFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")
      If Not String.IsNullOrEmpty(versionFileFullName) Then
        If File.Exists(versionFileFullName) Then
          versionFileExisted = True
        End If
      End If

      log(3, "Get Version of " & strFullName)
      EliminateCreoVersionFiles(modelFullName, False)
      Dim inputSet As XPlmComDataTypes.CXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection
      inputSet.Add(aDoc)
      ' Runs on a one-item set holding aDoc, ahead of the isPlmUnknown and multiple-open checks
      ' that read aDoc.
      getFileDetailsBulk(inputSet)
      If isPlmUnknown(aDoc) Then
        ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), aDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.DialogResult.OK)
        ActivateCreoParametricWindow(modelFullName)
        ' These message-box exits return True, not False: the user has been told why nothing
        ' happened.
        Return True
      End If
      If objectIsOpenedMulitpleTimesInSession(aDoc) Then
        ShowMessageBox(String.Format(GetResourceText("0089", "PDMP"), aDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.DialogResult.OK)
        ActivateCreoParametricWindow(modelFullName)
        Return True
      End If
      Dim versions As IXPlmDocument = showHistory(aDoc)
      ' OrElse stops at the first Nothing, so each later member is only read once the earlier ones
      ' exist. Any gap counts as no selection and returns False.
      If versions Is Nothing OrElse versions.Children Is Nothing OrElse versions.Children(1) Is Nothing OrElse versions.Children(1).ParameterList Is Nothing OrElse versions.Children(1).ParameterList.FieldCollection Is Nothing Then
        log(3, "Return value of showHistory was empty")
        ActivateCreoParametricWindow(modelFullName)
        ret = False
        Return ret
      End If
      Dim oField As IField = versions.Children(1).ParameterList.FieldCollection.getItemByName("Version")
      If oField IsNot Nothing Then
        log(3, String.Format("Version '{0}' was selected", oField.StringValue))

        Dim bReload As Boolean = False
        ' Writes the chosen Version field into aDoc. pdmpGetVersion builds its "getVersion" child
        ' parameter list from aDoc, so the choice reaches the transaction this way.
        aDoc.ParameterList.FieldCollection.Update2(oField)

        Dim outputGetVersion As IXPlmDocument = pdmpGetVersion(aDoc, "getVersions")
        If outputGetVersion IsNot Nothing AndAlso outputGetVersion.Children IsNot Nothing AndAlso outputGetVersion.Children(1) IsNot Nothing AndAlso outputGetVersion.Children(1).ParameterList IsNot Nothing Then
          'Find out if something got retrieved from PDM
          Dim oRetrievedTable As ITable = outputGetVersion.Children(1).ParameterList.getTable("Egflf_GetRetrieved")
          If oRetrievedTable IsNot Nothing AndAlso oRetrievedTable.FieldCollectionTable IsNot Nothing Then
            ' Reload rules: any row in Egflf_GetRetrieved forces a reload. With zero rows, a
            ' reload happens only if ModelModifiedCAD is true or a version file existed. For
            ' example, 0 rows, ModelModifiedCAD "false" and versionFileExisted True gives a
            ' reload. A missing table or output gives none.
            If oRetrievedTable.FieldCollectionTable.Count > 0 Then
              bReload = True
            Else
              log(3, "No new file retrieved from PDM")
              If GetBoolFromStringVal(aDoc.ParameterList.FieldCollection.getItemByName2("ModelModifiedCAD")) OrElse versionFileExisted Then
                bReload = True
              End If
            End If
          End If
        End If
        If bReload Then
          ' Passes both aDoc and the original modelFullName, which may be a selected component
          ' rather than the active document.
          ReloadFileInCreoAsyn(aDoc, modelFullName)
        End If
      Else
        log(3, "Version Field was empty")
      End If
      ' Reached also when no Version field came back; that case only logs and still counts as
      ' success.
      ret = True
    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(2)
    End Try
    Return ret
  End Function
  ''' <summary>
  ''' Raises a checkout request to the get latest version transaction
  ''' </summary>
  ''' <returns>Success</returns>
  ''' <remarks>
  ''' </remarks>
  Function getLatestVersion() As Boolean
    ' Same flow as getVersion, except no history dialog is shown and the version is fixed by
    ' pdmpGetLatestVersion.
    Dim ret As Boolean = False
    Try
      logStart(2)
      Dim modelFullName As String = String.Empty
      Dim selectedComponents As XPlmComDataTypes.IXPlmDocumentCollection = xplmCAD.GetSelectedComponents()
      If selectedComponents Is Nothing OrElse selectedComponents.Count < 1 Then
        modelFullName = xplmCAD.GetActiveDocument()
      Else
        modelFullName = selectedComponents(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
      End If
      Dim aDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(modelFullName)
      If aDoc Is Nothing Then
        log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
        ActivateCreoParametricWindow(modelFullName)
        Return False
      End If
      Dim strFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
      If Not connect(strFullName) Then
        ret = False
        Return ret
      End If

      Dim versionFileExisted As Boolean = False
      Dim versionFileFullName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullNameVersion")
      If Not String.IsNullOrEmpty(versionFileFullName) Then
        If File.Exists(versionFileFullName) Then
          versionFileExisted = True
        End If
      End If

      log(3, "Get Latest Version of " & strFullName)
      EliminateCreoVersionFiles(modelFullName, False)
      Dim inputSet As XPlmComDataTypes.CXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection
      inputSet.Add(aDoc)
      getFileDetailsBulk(inputSet)
      If isPlmUnknown(aDoc) Then
        ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), aDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.DialogResult.OK)
        ActivateCreoParametricWindow(modelFullName)
        Return True
      End If
      If objectIsOpenedMulitpleTimesInSession(aDoc) Then
        ShowMessageBox(String.Format(GetResourceText("0089", "PDMP"), aDoc.ParameterList.FieldCollection.getItemByName2("ModelName")), "", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.DialogResult.OK)
        ActivateCreoParametricWindow(modelFullName)
        Return True
      End If


      Dim bReload As Boolean = False

      ' The reload decision below uses the same rules as in getVersion: retrieved rows, or
      ' ModelModifiedCAD, or a version file existing beforehand.
      Dim outputGetLatestVersion As IXPlmDocument = pdmpGetLatestVersion(aDoc)
      If outputGetLatestVersion IsNot Nothing AndAlso outputGetLatestVersion.Children IsNot Nothing AndAlso outputGetLatestVersion.Children(1) IsNot Nothing AndAlso outputGetLatestVersion.Children(1).ParameterList IsNot Nothing Then
        'Find out if something got retrieved from PDM
        Dim oRetrievedTable As ITable = outputGetLatestVersion.Children(1).ParameterList.getTable("Egflf_GetRetrieved")
        If oRetrievedTable IsNot Nothing AndAlso oRetrievedTable.FieldCollectionTable IsNot Nothing Then
          If oRetrievedTable.FieldCollectionTable.Count > 0 Then
            bReload = True
          Else
            log(3, "No new file retrieved from PDM")
            If GetBoolFromStringVal(aDoc.ParameterList.FieldCollection.getItemByName2("ModelModifiedCAD")) OrElse versionFileExisted Then
              bReload = True
            End If
          End If
        End If
      End If
      If bReload Then
        ReloadFileInCreoAsyn(aDoc, modelFullName)
      End If
      ret = True
    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(2)
    End Try
    Return ret
  End Function

  Function pdmpGetLatestVersion(iRoot As IXPlmDocument) As IXPlmDocument
    Dim ret As IXPlmDocument = Nothing
    Try
      logStart(4)
      Dim field As New XPlmComDataTypes.CField
      field.Name = "Version"
      ' Sets iRoot's Version field to "0" through Update2, changing the caller's document before
      ' the "getLatestVersions" transaction is built from it.
      field.Value = "0"
      iRoot.ParameterList.FieldCollection.Update2(field)
      ret = pdmpGetVersion(iRoot, "getLatestVersions")

    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(4)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Builds a two-level request: a head document from the transaction section named by
  ''' getVersionTransaction (with no source document), plus one child from the "getVersion" section
  ''' filled from iRoot. It returns xplmPLM.InvokeMethod's output, or Nothing when either parameter
  ''' list cannot be built or an exception occurs.
  ''' </summary>
  Private Function pdmpGetVersion(iRoot As IXPlmDocument, getVersionTransaction As String) As IXPlmDocument
    Dim ret As IXPlmDocument = Nothing
    Try
      logStart(g_LogLevel_BugTracing)
      ' get version transaction
      Dim headDocument As IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
      headDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, getVersionTransaction, Nothing)
      If headDocument.ParameterList Is Nothing Then
        Return ret
      End If
      log(7, "HEADDOCUMENT")
      log(7, headDocument)

      Dim childDocument As IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
      childDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getVersion", iRoot)
      If childDocument.ParameterList Is Nothing Then
        Return ret
      End If
      ' The head template may come without a Children collection, so one is created before the
      ' child is attached.
      If headDocument.Children Is Nothing Then
        headDocument.Children = New XPlmComDataTypes.CXPlmDocumentCollection
      End If
      headDocument.Children.Add(childDocument)
      log(7, "CHILDDOCUMENT")
      log(7, childDocument)

      Dim outputDoc As IXPlmDocument = xplmPLM.InvokeMethod(headDocument)
      log(7, "OUTPUT")
      log(7, outputDoc)

      ret = outputDoc
    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(g_LogLevel_BugTracing)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Uses the same head/child pattern as pdmpGetVersion, with the "showHistories" and "showHistory"
  ''' sections. getVersion reads the chosen Version from the first child of the returned document.
  ''' </summary>
  Private Function showHistory(iRoot As IXPlmDocument) As IXPlmDocument
    Dim ret As IXPlmDocument = Nothing
    Try
      logStart(g_LogLevel_BugTracing)
      Dim headDocument As IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
      headDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "showHistories", Nothing)
      If headDocument.ParameterList Is Nothing Then
        Return ret
      End If
      log(7, "HEADDOCUMENT")
      log(7, headDocument)

      Dim childDocument As IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
      childDocument.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "showHistory", iRoot)
      If childDocument.ParameterList Is Nothing Then
        Return ret
      End If
      If headDocument.Children Is Nothing Then
        headDocument.Children = New XPlmComDataTypes.CXPlmDocumentCollection
      End If
      headDocument.Children.Add(childDocument)
      log(7, "CHILDDOCUMENT")
      log(7, childDocument)

      Dim outputDoc As IXPlmDocument = xplmPLM.InvokeMethod(headDocument)
      log(7, "OUTPUT")
      log(7, outputDoc)

      ret = outputDoc
    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(g_LogLevel_BugTracing)
    End Try
    Return ret
  End Function

End Module
