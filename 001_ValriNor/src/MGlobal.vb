' Holds the add-in's shared state: the connector objects for the CAD session, the PLM side and its
' utilities, the log-level constants, resource and transaction file names, and details of the
' current vault, user and session. The other modules read and write these fields directly, so each
' must be assigned before any code that uses it runs. Setting LocalVaultDir also moves the Creo
' working directory into the vault when needed.
Imports XPlmCreoParametricConnector
Imports XPlmComConnector
Imports XPlmComDataTypes


Module MGlobal
  ' --- Public ---
  Public xplmGlobalService As XPlmComService.CGlobalService
  Public xplmApp As CXPlmComApplication
  Public xplmCAD As CCreoParametric
  Public xplmUtilities As CXPlmUtilities
  Public xplmPLM As PDMPConnector.CPDMPConnector
  Public comLog As XPlmComLog.LogManager = Nothing
  Public errorMessage As String
  Public errorHandlerType As Long
  Public Const RESOURCE_IDENT As String = "PROE"
  ''' <summary>
  ''' The named log levels are 1, 5 and 8; callers also pass other numbers such as 2, 3, 4 and 7 to
  ''' logStart, logEnd and log.
  ''' </summary>
  Public Const g_LogLevel_Production As Integer = 1
  Public Const g_LogLevel_BugTracing As Integer = 5
  Public Const g_LogLevel_Debug As Integer = 8
  '--- Resource fields ---
  Public pdmpLoggingTagName As String = "ValriNor"
  Public transactionXmlFile As String = "PDMPCreoParametricTransaction.xml"
  Public MessageBoxCaption As String = "SOLIDWORKS PDM"
  Private _localVaultDir As String = "" ' like "D:\TestVault\$" or "D:\TestVault"
  Public Property LocalVaultDir As String
    Get
      Return _localVaultDir
    End Get
    Set(value As String)
      ' The value is always stored, but the working directory is only synced when xplmCAD already
      ' exists and the value is non-empty. A vault set before the CAD connector is created leaves
      ' the working directory unchanged.
      _localVaultDir = value
      'Check Working dir
      If xplmCAD IsNot Nothing Then
        If Not String.IsNullOrEmpty(_localVaultDir) Then
          'compare the working dir with value
          Dim wDir As String = xplmCAD.GetWorkingDirectory()
          ' The prefix test ignores case. For example, working dir "d:\testvault\parts" with vault
          ' "D:\TestVault" is left alone, while "C:\work" or an empty working dir is switched to
          ' the vault folder.
          If String.IsNullOrEmpty(wDir) OrElse Not wDir.ToLower().StartsWith(_localVaultDir.ToLower()) Then
            xplmCAD.SetWorkingDirectory(_localVaultDir)
          End If
        End If
      End If
    End Set
  End Property
  Public CurrentVaultName As String = ""
  Public CurrentUser As String = ""
  Public CurrentUserFullName As String = ""
  Public CurrentSessionName As String = ""
  Public CurrentSessionNameWithFullName As String = ""
	Public CurrentVaultViews As IXPlmDocument = Nothing
	Public ExtensionToDataCardVariablesDictionary As Dictionary(Of String, IXPlmDocument) = New Dictionary(Of String, IXPlmDocument)
  Public CurrentConfigurationFileName As String = ""
  Public ThresholdCheckForNewlyAddedFiles As Integer = 4
  Public PostSaveEventEnabled As Boolean = False
  Public PostSaveAllEventEnabled As Boolean = False
  Public PostCopyAllEventEnabled As Boolean = False

	Public Enum VersionStatus
		IsLatest = 0
		IsOutdated = 1
		IsModified = 2
	End Enum

	Public ConnectionIdPidFile As String = ""

  Public Enum TraverseMode
    Full = 0
    ConfigurationSpecific = 1
    StandardCompoentsTrue = 2
    StandardComponentsFalse = 3
    ForViewing = 4
  End Enum

End Module
