Imports XPlmComDataTypes
Imports XPlmCreoParametricConnector

Module MConvert
  ''' <summary>
  ''' Returns "OK" on success. Otherwise it returns a resource message or the exception text.
  ''' </summary>
  Public Function ConvertModel(ByVal modelFullName As String, targetFormat As String) As String
    Try
      logStart(4)
      'Check prerequisites
      If String.IsNullOrEmpty(modelFullName) Then
        Return GetResourceText("0013", "PDMP")
      End If
      If String.IsNullOrEmpty(targetFormat) Then
        Return GetResourceText("0064", "PDMP")
      End If

      'Ensure this file, which is loaded into the session, came from same vault. If not, force a disconnect/reconnect.
      'Achieve this by comparing the target's containing directory structure with LocalVaultDir. If it's a mismatch,
      'perform disconnect/reconnect.
      If Not String.IsNullOrEmpty(LocalVaultDir) Then
        ' The comparison ignores case, so "d:\testvault\a.prt" counts as inside "D:\TestVault",
        ' while "D:\TestVault2\a.prt" does not.
        If Not modelFullName.StartsWith(LocalVaultDir.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar, True, Nothing) Then
          disconnect()
        End If
      End If


      'Reconnect to PLM if we're not connected
      connect(modelFullName)

      log(g_LogLevel_BugTracing, "Load object into Creo Parametric")
      OpenFile(modelFullName)
      log(g_LogLevel_BugTracing, "Object into Creo Parametric laoded")

      log(g_LogLevel_BugTracing, "Converting starts ...")

      Dim oOptions As IFieldCollection = New CFieldCollection
      ' The comparison is case-sensitive, so only "PDF" gets options. The options come as
      ' "name=value" pairs separated by ";", and pairs that do not split into exactly two
      ' non-empty parts are skipped. For example, "a=1;;b=2;c" yields a=1 and b=2.
      If String.Equals("PDF", targetFormat) Then
        Dim pdfOptionList As String = GetXPlmProperty("CreoParametricViewFilePDFOption", False)
        If pdfOptionList.Trim.Length > 0 Then
          Dim pdfOptionListArr() As String = pdfOptionList.Split(New String() {";"}, System.StringSplitOptions.RemoveEmptyEntries)
          For Each item As String In pdfOptionListArr
            Dim pdfOption() As String = item.Split(New String() {"="}, System.StringSplitOptions.RemoveEmptyEntries)
            If pdfOption.Length = 2 Then
              oOptions.AddField(pdfOption(0), pdfOption(1))
            End If
          Next
        End If
      End If

      Dim savedFiles As IXPlmDocumentCollection = xplmCAD.SaveAsViewFile(modelFullName, targetFormat, oOptions)
      ' An empty collection of saved files is reported as a failed conversion.
      If savedFiles.Count > 0 Then
        log(g_LogLevel_BugTracing, "Converting finished successfully")
      Else
        log(g_LogLevel_BugTracing, "Converting failed")
        Return GetResourceText("0093", "PDMP")
      End If

      Return "OK"
    Catch ex As Exception
      Dim sError As String = ex.Message
      log(4, sError)
      Return sError
    Finally
      ' The model is closed on every exit, including the early returns above. A failed close is
      ' only logged, so it cannot replace the returned value.
      Try
        xplmCAD.Close(modelFullName)
      Catch ex As Exception
        log(4, "xplmCAD.Close failed.")
      End Try
      logEnd(4)
    End Try
  End Function

End Module
