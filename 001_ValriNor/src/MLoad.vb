' Opens a model in Creo, optionally letting the user pick it first. With an empty path it connects
' using the working directory, if there is one, and runs the "browseFiles" transaction. The chosen
' path is written back through the ByRef argument. A given path only triggers a connect when it
' belongs to a vault. The file is opened only if it exists.
Imports XPlmCreoParametricConnector
Imports XPlmComConnector
Imports XPlmComDataTypes
Imports System.IO

Module MLoad
  Public Function OpenFile(ByRef modelFullName As String) As Boolean
    Dim success As Boolean = False
    Try
      logStart(3)
      Dim input As IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
      ' An all-blank name counts as empty and starts browsing.
      If modelFullName.Trim.Length = 0 Then
        log(g_LogLevel_BugTracing, "ModelFullName not provided. Browse for file..")

        'Try to get the active workspace dir
        Dim workingDir As String = xplmCAD.GetWorkingDirectory()
        If String.IsNullOrEmpty(workingDir) Then
          log(g_LogLevel_BugTracing, "Connect without parameter.")
          If Not connect(Nothing) Then
            Return False
          End If
        Else
          log(g_LogLevel_BugTracing, "Connect with parameter 'WorkingDir' = " & workingDir & ".")
          If Not connect(workingDir) Then
            Return False
          End If
        End If
        input.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "browseFiles", Nothing)
        If input.ParameterList Is Nothing Then
          Return False
        End If
        ' The browse dialog starts in the Creo working directory, which may be empty.
        input.ParameterList.FieldCollection.getItemByName("DefaultFolder").Value = workingDir
        Dim outputDoc As IXPlmDocument = xplmPLM.InvokeMethod(input)
        If outputDoc IsNot Nothing Then
          modelFullName = outputDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
        End If
      Else
        ' Files outside every vault are opened without connecting.
        If doesFileBelongToAnyVault(modelFullName) Then
          If Not connect(modelFullName) Then
            Return False
          End If
        End If
      End If
      ' When browsing returned nothing, the name stays blank. The open is skipped and the call
      ' still reports True.
      If Not modelFullName.Trim.Length = 0 Then
        If xplmUtilities.FileExist2(modelFullName) Then
          xplmCAD.Open(modelFullName)
        Else
          ShowMessageBox(String.Format(GetResourceText("0013", "PDMP")), "", System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information, Windows.Forms.DialogResult.OK)
          Return False
        End If
      End If
      success = True
    Catch ex As Exception
      errorhandler(ex)
    Finally
      logEnd(3)
    End Try
    Return success
  End Function

End Module
