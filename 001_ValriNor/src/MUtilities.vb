' Links an add-in running inside a CAD session with a PDM vault through the XPlm COM connectors.
' initApplication lazily creates the connector objects kept in globals (application, PLM, CAD,
' utilities, global service) and reads configuration once, while connect and disconnect manage the
' vault session, the vault, user and session-name globals, and the module flags below. Most vault
' calls follow one pattern: a head document is built from a named transaction in
' transactionXmlFile, one child is added per input document, the PLM connector's InvokeMethod runs
' it, and the result fields are merged back into the inputs by position or by key. Every method
' brackets its work with logStart and logEnd at a matching level. Failures go to errorhandler,
' which logs and, unless silent mode is configured, shows a message box, after which callers see
' the method's default result.
Imports XPlmComDataTypes
Imports XPlmComConnector
Imports XPlmCreoParametricConnector
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.IO

Module MUtilities

    ''' <summary>
    ''' Win32 calls used only to bring an already running search tool back to the front. ShowWindow
    ''' takes the handle as Integer, so the caller narrows it with ToInt32.
    ''' </summary>
    Private Declare Ansi Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Private Declare Ansi Function SetForegroundWindow Lib "user32" (ByVal handle As IntPtr) As Integer

    ''' <summary>
    ''' Set by initApplication once logging and configuration have been read, and cleared by
    ''' releaseApplication. It stops the property reading from running again on every
    ''' initApplication call.
    ''' </summary>
    Private m_init As Boolean = False
    ''' <summary>
    ''' True after connect has read vault, user and session data from a connect result. disconnect
    ''' clears it together with those globals, and it decides whether connect contacts the vault at
    ''' all.
    ''' </summary>
    Private m_connected As Boolean = False
    ''' <summary>
    ''' True once the connect transaction returned a document. While it is set, the lower-level
    ''' connect helper skips the vault call and returns a fresh empty document. disconnect and
    ''' releaseApplication reset it.
    ''' </summary>
    Private m_connected_to_PDMP As Boolean = False
    ''' <summary>
    ''' Error Handler
    ''' </summary>
    ''' <param name="exception">Catched Exception</param>
    ''' <remarks></remarks>
    Public Sub errorhandler(ByRef exception As Exception)
        ' Central catch handler for this module. The log always gets the exception text with file
        ' paths cut down to file names, and the configured mode decides the rest. NonSilent also
        ' shows a modal box with the full message, Silent stores that message in the global
        ' errorMessage, and any other configured value only logs. The VB Err object is cleared
        ' first so that On Error code further up does not see a stale error. Callers use it as the
        ' last step in Catch and then return their default result.
        logStart()
        Dim errorMsg As String = exception.Message
        ' The shortened text goes only to the log; the message box and errorMessage keep the plain
        ' Message.
        Dim errorMsgWithoutPath As String = FormatExceptionToString(exception)
        Err().Clear()
        Select Case MGlobal.errorHandlerType
            Case ErrorHandlerType.NonSilent
                log(g_LogLevel_Production, errorMsgWithoutPath)
                ' Two resource texts form the box title and the lead sentence, and the full
                ' message follows after a blank line.
                MessageBox.Show(GetResourceText("0021") & Environment.NewLine & Environment.NewLine & errorMsg,
                                GetResourceText("0020"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case ErrorHandlerType.Silent
                log(g_LogLevel_Production, errorMsgWithoutPath)
                ' Only the latest message is kept, because each call overwrites the previous one.
                errorMessage = errorMsg
            Case Else
                log(g_LogLevel_Production, errorMsgWithoutPath)
        End Select
        logEnd()
    End Sub

#Region "Exception helper function"

    ''' <summary>
    ''' Turns an exception's ToString into one line with directory parts removed. Each line is
    ''' searched for its first path-like run: an optional drive letter and colon, then one or more
    ''' slash or backslash segments made of word characters and dots. That run is replaced by its
    ''' last segment, so "at Foo() in C:\src\Mod.vb" becomes "at Foo() in Mod.vb". The lines are
    ''' then appended without separators. If anything fails, the bare Message is returned instead.
    ''' </summary>
    Private Function FormatExceptionToString(ByRef ex As Exception) As String
        Try
            logStart(9)
            Dim sExceptionAsString As String = ""
            Dim sb As New System.Text.StringBuilder
            ' RemoveEmptyEntries drops blank lines, and the join below adds no line breaks back,
            ' so the log entry is one long line.
            Dim sEx As String() = ex.ToString.Split(New String() {System.Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Dim pattern As String = "((?:[a-zA-Z]\:){0,1}(?:[\\/][\w.]+){1,})"

            For Each exLine As String In sEx
                Dim pathMatch As Match = Regex.Match(exLine, pattern, RegexOptions.IgnoreCase)
                If pathMatch.Success Then
                    Dim value As String = ""
                    Try
                        ' If GetFileName rejects the matched text, the utilities' name helper is
                        ' tried. If that throws too, value stays empty and the path is simply
                        ' deleted from the line.
                        value = IO.Path.GetFileName(pathMatch.Value)
                    Catch ex1 As Exception
                        Try
                            value = xplmUtilities.GetNameByPath(pathMatch.Value)
                        Catch ex2 As Exception

                        End Try
                    End Try
                    ' Replace removes every occurrence of that same matched path in the line, but
                    ' a second, different path on the same line is left as it is.
                    exLine = exLine.Replace(pathMatch.Value, value)
                End If
                sb.Append(exLine)
            Next
            sExceptionAsString = sb.ToString
            log(10, "Result: " + sExceptionAsString)
            Return sExceptionAsString
        Catch ex1 As Exception
            Return ex.Message
        Finally
            logEnd(9)
        End Try
    End Function

#End Region

#Region "Initialize/Release Creo Elements/Pro Application"
    ''' <summary>
    ''' Safe to call repeatedly. Each connector is created only while its global is Nothing, and
    ''' logging, error mode and event switches are set up only on the first pass that completes. The
    ''' utilities object must exist before initLogging, which reads its settings through
    ''' null-conditional calls and would otherwise find none. Returns True unless something throws.
    ''' A throw goes to errorhandler, whose mode may still be the default because it is read further
    ''' down.
    ''' </summary>
    Public Function initApplication() As Boolean
        initApplication = False
        Try

            Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()

            If (xplmGlobalService Is Nothing) Then
                xplmGlobalService = New XPlmComService.CGlobalService
            End If

            If (xplmApp Is Nothing) Then
                xplmApp = xplmClassFact.Create()
            End If

            'And this is the PDMP Connector
            If (xplmPLM Is Nothing) Then
                xplmPLM = New PDMPConnector.CPDMPConnector
            End If

            If (xplmCAD Is Nothing) Then
                xplmCAD = New XPlmCreoParametricConnector.CCreoParametric
            End If

            If (xplmUtilities Is Nothing) Then
                xplmUtilities = New XPlmComConnector.CXPlmUtilities
            End If

            'Init Logging
            If (m_init = False) Then

                ' Logging starts before the error mode and properties are read, so failures in
                ' those reads are already logged.
                initLogging()

                logStart(g_LogLevel_Production)

                ' From here on, errorhandler and ShowMessageBox honour the configured silent mode.
                MGlobal.errorHandlerType = getErrorHandlerType()

                ' The property is fetched upper-cased, so "true" and "True" both enable the event,
                ' while any other text, "1" included, disables it. A property the source returns
                ' as Nothing makes the lookup throw. That skips the rest of this block and leaves
                ' m_init False, so the next call tries again.
                If (GetXPlmProperty("CreoParametricEvent_PostSaveAllNotify", True) = "TRUE") Then
                    PostSaveAllEventEnabled = True
                Else
                    PostSaveAllEventEnabled = False
                End If

                If (GetXPlmProperty("CreoParametricEvent_PostSaveNotify", True) = "TRUE") Then
                    PostSaveEventEnabled = True
                Else
                    PostSaveEventEnabled = False
                End If

                If (GetXPlmProperty("CreoParametricEvent_PostCopyAllNotify", True) = "TRUE") Then
                    PostCopyAllEventEnabled = True
                Else
                    PostCopyAllEventEnabled = False
                End If

                ' No upper-casing here: the value is a file path used later to register and remove
                ' the connect-id file.
                ConnectionIdPidFile = GetXPlmProperty("CreoParametricPDMPConnectionIdPIDFile")
                log(g_LogLevel_BugTracing, String.Format("CreoParametricPDMPConnectionIdPIDFile defined as {0}", ConnectionIdPidFile))

                ' Whole hours used by the recent-file check. A value Convert.ToInt32 rejects is
                ' ignored, and the threshold keeps its previous value.
                Dim tmp As String = GetXPlmProperty("ThresholdCheckForNewlyAddedFiles")
                If Not String.IsNullOrEmpty(tmp) Then
                    Try
                        ThresholdCheckForNewlyAddedFiles = Convert.ToInt32(tmp)
                    Catch ex As Exception

                    End Try
                End If
                ' Set last, so that a throw anywhere above leaves initialization to be redone on
                ' the next call.
                m_init = True
                logEnd(g_LogLevel_Production)
            End If

            initApplication = True
        Catch ex As Exception
            errorhandler(exception:=ex)
        End Try
    End Function

    ''' <summary>
    ''' Undoes initApplication. Only when initialized, it calls the class factory's Destroy and
    ''' clears every connector global, the cached vault views and the connect-transaction flag. The
    ''' next initApplication then builds new objects, and getVaultViews asks the vault again. m_init
    ''' is cleared in any case. Returns True unless something throws, which goes to errorhandler.
    ''' </summary>
    Public Function releaseApplication() As Boolean
        Dim bSuccess As Boolean = False
        Try
            logStart(g_LogLevel_Production)
            If (m_init = True) Then
                Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()
                xplmClassFact.Destroy()

                If (Not xplmCAD Is Nothing) Then
                    xplmCAD = Nothing
                End If

                If (Not xplmPLM Is Nothing) Then
                    xplmPLM = Nothing
                End If

                If (Not xplmApp Is Nothing) Then
                    xplmApp = Nothing
                End If

                If (Not xplmUtilities Is Nothing) Then
                    xplmUtilities = Nothing
                End If

                If (Not xplmGlobalService Is Nothing) Then
                    xplmGlobalService = Nothing
                End If

                ' Dropping the cache makes getVaultViews run its transaction again after the next
                ' init.
                CurrentVaultViews = Nothing

                m_connected_to_PDMP = False
            End If

            ' Cleared outside the If, so calling release twice is harmless.
            m_init = False

            bSuccess = True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_Production)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Ensures a vault session and returns whether one exists. When a model path is given and a
    ''' local vault folder is already known, a path outside that folder (case-insensitive prefix
    ''' test) disconnects first, so that the model's own vault gets connected. Example: vault folder
    ''' D:\VaultA with model E:\VaultB\x.prt disconnects and reconnects with the model name, while
    ''' D:\VaultA\p\x.prt keeps the session. The test is a plain prefix, so D:\VaultAB\x.prt also
    ''' counts as inside D:\VaultA. Exceptions go to errorhandler and give False.
    ''' </summary>
    Public Function connect(Optional modelFullName As String = Nothing) As Boolean
        Try
            logStart(g_LogLevel_Production)

            If Not String.IsNullOrEmpty(modelFullName) AndAlso Not String.IsNullOrEmpty(LocalVaultDir) Then
                If Not modelFullName.StartsWith(LocalVaultDir, True, Nothing) Then
                    disconnect()
                End If
            End If

            ' The vault is contacted only when no session exists; an existing session is reused
            ' and True returned.
            If (Not m_connected) Then
                log(g_LogLevel_Debug, "There was no connection to SOLIDWORKS PDM (via connect)")
                ' When the connect transaction already succeeded earlier, the helper returns an
                ' empty document. The fields below are then filled only if that document carries a
                ' field collection.
                Dim pDoc As IXPlmDocument = connectToSolidWorksPdm(modelFullName)
                If Not pDoc Is Nothing AndAlso Not pDoc.ParameterList Is Nothing Then
                    Dim pFc As IFieldCollection = pDoc.ParameterList.FieldCollection
                    If Not pFc Is Nothing Then
                        ' The rest of the module reads these globals: the vault name for the
                        ' search tool, the vault folder for connect and the explorer view, and the
                        ' user names for session names. setCurrentSessionName fills only session
                        ' names that are still empty, which disconnect blanked.
                        CurrentVaultName = pFc.getItemByName2("Vault")
                        LocalVaultDir = pFc.getItemByName2("VaultFullPath")
                        CurrentUser = pFc.getItemByName2("User")
                        CurrentUserFullName = pFc.getItemByName2("UserFullName")
                        setCurrentSessionName()
                        m_connected = True
                    End If
                End If
            End If
            Return m_connected
        Catch exc As Exception
            errorhandler(exc)
            Return False
        Finally
            logEnd(g_LogLevel_Production)
        End Try
    End Function

    ''' <summary>
    ''' Runs the connect transaction unless it already succeeded. A given model path is offered to
    ''' the transaction as ModelFullName so that the definition can use it. Returns the PLM result,
    ''' or Nothing when the definition yields no parameter list. While the flag is set, and also
    ''' after an exception handled by errorhandler, it returns a new empty document. Callers must
    ''' therefore check the ParameterList, not only the document.
    ''' </summary>
    Public Function connectToSolidWorksPdm(modelFullName As String) As IXPlmDocument
        Try
            logStart(g_LogLevel_Production)
            Dim pDoc As IXPlmDocument = New CXPlmDocument()
            Dim theDocument As IXPlmDocument = Nothing

            If (Not m_connected_to_PDMP) Then
                log(g_LogLevel_Debug, "There was no connection to SOLIDWORKS PDM (via connectToSolidWorksPdm)")

                If Not String.IsNullOrEmpty(modelFullName) Then
                    pDoc.ParameterList = New CParameterList()
                    pDoc.ParameterList.FieldCollection = New CFieldCollection()
                    pDoc.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
                End If

                Dim pInputParameterList As IParameterList
                ' Same pattern as every transaction here: the alias names a definition in
                ' transactionXmlFile, and the document passed in supplies the values it is filled
                ' from.
                pInputParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "connect", pDoc)

                If pInputParameterList Is Nothing Then
                    Return Nothing
                End If

                ' The input document is reused as the request, with its parameter list replaced by
                ' the filled transaction list.
                pDoc.ParameterList = pInputParameterList

                theDocument = xplmPLM.InvokeMethod(pDoc)

                If Not theDocument Is Nothing Then
                    m_connected_to_PDMP = True
                End If

                pDoc = Nothing
            Else
                theDocument = New CXPlmDocument()
            End If
            Return theDocument
        Catch exc As Exception
            errorhandler(exc)
            Return New CXPlmDocument()
        Finally
            logEnd(g_LogLevel_Production)
        End Try
    End Function

    ''' <summary>
    ''' Only an active session sends the disconnect transaction, whose result is ignored. It also
    ''' blanks the vault, user and session-name globals so the next connect reads them afresh. The
    ''' connect-transaction flag is cleared on every path that reaches the end, even without a
    ''' session. If the disconnect definition yields nothing, it returns False early and leaves the
    ''' session flag and globals unchanged. Exceptions go to errorhandler and give False.
    ''' </summary>
    Public Function disconnect() As Boolean
        Try
            logStart(g_LogLevel_Production)

            If (m_connected) Then
                log(g_LogLevel_Debug, "There was a connection to SOLIDWORKS PDM")

                Dim pDoc As IXPlmDocument = New CXPlmDocument()
                Dim pInputParameterList As IParameterList

                pInputParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "disconnect", Nothing)
                If pInputParameterList Is Nothing Then
                    Return False
                End If
                pDoc.ParameterList = pInputParameterList

                xplmPLM.InvokeMethod(pDoc)
                pDoc = Nothing

                CurrentVaultName = String.Empty
                LocalVaultDir = String.Empty
                CurrentUser = String.Empty
                CurrentUserFullName = String.Empty
                CurrentSessionName = String.Empty
                CurrentSessionNameWithFullName = String.Empty
                m_connected = False
            End If

            m_connected_to_PDMP = False


            Return True
        Catch exc As Exception
            errorhandler(exc)
            Return False
        Finally
            logEnd(g_LogLevel_Production)
        End Try
    End Function

#End Region

#Region "Log Script Engine Functions"

    ''' <summary>
    ''' Creates the log manager once and configures it only while it is not yet enabled. Settings
    ''' come from properties read through the utilities object; if that object is missing, every
    ''' value is Nothing and logging stays off. The enable flag goes through Convert.ToBoolean, so
    ''' "True" or "false" work but "1" throws, and a non-numeric level throws as well. Both cases
    ''' end in errorhandler with a False result. With logging enabled but no file configured, it
    ''' returns True without creating a log.
    ''' </summary>
    Public Function initLogging() As Boolean
        initLogging = False
        Try
            If comLog Is Nothing Then comLog = New XPlmComLog.LogManager
            ' A second call leaves an already enabled log as it is.
            If Not comLog?.Enabled Then
                Dim strEnableLogging As String = xplmUtilities?.GetProperty("EnablePDMPLogging")
                Dim strLogLevel As String = xplmUtilities?.GetProperty("PDMPLogLevel")
                Dim strLogFile As String = xplmUtilities?.GetProperty("PDMPLogFile")
                Dim strLogIncludeDate As String = xplmUtilities?.GetProperty("PDMPLogIncludeDate")
                Dim strLogType As String = xplmUtilities?.GetProperty("PDMPLogType")
                Dim boTmp As Boolean = False
                If Not String.IsNullOrEmpty(strEnableLogging) Then
                    boTmp = Convert.ToBoolean(strEnableLogging)
                End If
                Dim intTmp As Integer = 0
                If Not String.IsNullOrEmpty(strLogLevel) Then
                    intTmp = Convert.ToInt32(strLogLevel)
                End If

                If boTmp Then
                    If String.IsNullOrEmpty(strLogFile) Then
                        initLogging = True
                        Exit Function
                    End If

                    If String.IsNullOrEmpty(strLogType) Then
                        ' Default log type when none is configured.
                        strLogType = "SharedXMLAppendLog"
                    End If

                    Dim logSettings As IFieldCollection = New CFieldCollection()
                    logSettings.AddField("File", strLogFile)
                    logSettings.AddField("Type", strLogType)
                    logSettings.AddField("LogLevel", intTmp)
                    logSettings.AddField("IncludeDate", strLogIncludeDate)
                    ' Title names the running assembly, while Version is taken from the assembly
                    ' that defines CScriptEngine.
                    logSettings.AddField("Title", Assembly.GetExecutingAssembly.FullName)
                    logSettings.AddField("Version", String.Format("V.{0}", Assembly.GetAssembly(GetType(CScriptEngine)).GetName().Version))

                    ' The tag is registered before Create, and every later Enter, Leave and Write
                    ' call uses the same tag name.
                    comLog.RegisterName(pdmpLoggingTagName, pdmpLoggingTagName)

                    comLog.Create(logSettings)
                End If
            End If
            initLogging = True
        Catch ex As Exception
            errorhandler(exception:=ex)
        End Try
    End Function

    ' Log that we are entering this function
    Public Sub logStart()
        ' comLog?.Enabled is a nullable Boolean that stays empty while no log manager exists, so
        ' HasValue makes every log helper a no-op before initLogging. All helpers below share this
        ' guard. Frame 1 of the stack trace is the caller, whose method name is recorded. Each
        ' logStart needs a logEnd at the same level, usually in Finally, to keep the Enter/Leave
        ' nesting balanced.
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            Dim theFrame As StackFrame = New StackTrace().GetFrame(1)
            Dim theMethod As Reflection.MethodBase = theFrame.GetMethod()
            comLog.Enter(pdmpLoggingTagName, g_LogLevel_Production, theMethod.Name)
        End If
    End Sub

    ' Log that we are entering this function with a specific output level
    Public Sub logStart(ByVal level As Integer)
        ' Same as the parameterless overload, but at the caller's level. The stack walk only
        ' happens when logging is on.
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            Dim theFrame As StackTrace = New StackTrace()
            Dim theMethod As Reflection.MethodBase = theFrame.GetFrame(1).GetMethod()
            comLog.Enter(pdmpLoggingTagName, level, theMethod.Name)
        End If
    End Sub

    Public Sub logEnd()
        ' Closes an entry opened by the parameterless logStart, which uses the production level.
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            comLog.Leave(pdmpLoggingTagName, g_LogLevel_Production)
        End If
    End Sub

    ' Log that we are leaving this function with a specific output level
    Public Sub logEnd(ByVal level As Integer)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            ' The level must match the one given to the corresponding logStart.
            comLog.Leave(pdmpLoggingTagName, level)
        End If
    End Sub

    ' Log an error
    Public Sub log(ByVal level As Integer, ByVal message As String)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            comLog.WriteInfo(pdmpLoggingTagName, level, message)
        End If
    End Sub

    ' Log the contents of a ParameterList
    Public Sub log(ByVal level As Integer, ByVal doc As IXPlmDocument)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            ' Writes the document's parameter list; once logging is on, the document itself must
            ' not be Nothing.
            comLog.WriteParameterList(pdmpLoggingTagName, level, doc.ParameterList, True)
        End If
    End Sub

    ' Log the contents of a ParameterList
    Public Sub log(ByVal level As Integer, ByVal parameterList As IParameterList)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            comLog.WriteParameterList(pdmpLoggingTagName, level, parameterList, True)
        End If
    End Sub

    Public Sub log(ByVal level As Integer, ByVal ex As Exception)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            ' Unlike errorhandler, this writes the full exception text, paths included.
            comLog.WriteError(pdmpLoggingTagName, level, ex.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Logs the direct children of a PLM result, one entry per field with a non-empty value.
    ''' Grandchildren and the head document's own fields are not logged. Used right after the bulk
    ''' transactions to record what came back.
    ''' </summary>
    Public Sub logInvokeResult(ByVal level As Integer, ByVal pDoc As XPlmComDataTypes.IXPlmDocument)
        If (comLog?.Enabled).HasValue AndAlso CType(comLog?.Enabled, Boolean) = True Then
            If Not pDoc.Children Is Nothing Then
                For Each XPlmDocChild As IXPlmDocument In pDoc.Children
                    If Not XPlmDocChild.ParameterList Is Nothing Then
                        If Not XPlmDocChild.ParameterList.FieldCollection Is Nothing Then
                            For Each field As XPlmComDataTypes.IField In XPlmDocChild.ParameterList.FieldCollection
                                If Not String.IsNullOrEmpty(field.Value.ToString) Then
                                    MUtilities.log(level, "Field with name " & field.Name & " has value " & field.Value.ToString)
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#End Region

#Region "Get from xPLM properties, transaction and error codes"

    ''' <summary>
    ''' Gets a value from error codes.
    ''' Returns an empty string if error code not found.
    ''' Typically called from the implementation of the method GetResourceText() in the CAD script engine
    ''' </summary>
    ''' <param name="idNumber">SolidWorks warning ID</param>
    ''' <returns>The error string associated with the ID.</returns>
    ''' <remarks></remarks>
    Public Function GetResourceText(ByVal idNumber As String, Optional prefix As String = "") As String
        ' Builds the message key as prefix plus id, falling back to RESOURCE_IDENT when no prefix
        ' is given; prefix "AB" with id "0043" asks for "AB0043". The application object is
        ' created on demand. Lookup errors are only logged and leave an empty string, so a message
        ' box built from it may show blank text.
        logStart(10)
        GetResourceText = String.Empty
        Try
            If xplmApp Is Nothing Then
                Dim xplmClassFact As CXPlmClassFactory
                xplmClassFact = New CXPlmClassFactory()
                xplmApp = xplmClassFact.Create()
            End If

            If (prefix.Length > 0) Then
                GetResourceText = xplmApp.GetMessage(String.Format("{0}{1}", prefix, idNumber))
            Else
                GetResourceText = xplmApp.GetMessage(String.Format("{0}{1}", RESOURCE_IDENT, idNumber))
            End If
        Catch ex As Exception
            log(10, ex)
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Checks if a transaction exists with the given name
    ''' </summary>
    ''' <param name="aliasname"></param>
    ''' <returns>true if the transaction is defined</returns>
    ''' <remarks></remarks>
    Public Function transactionExists(aliasname As String) As Boolean
        ' Tests for a transaction by calling GetXmlParameterList and catching any exception. Only
        ' an exception marks the alias as missing. A call that returns Nothing still counts as
        ' existing, although other methods here treat Nothing as not defined.
        transactionExists = True
        Try
            logStart(10)
            xplmUtilities.GetXmlParameterList(transactionXmlFile, aliasname, Nothing)
        Catch ex As Exception
            log(10, "Transaction " & aliasname & " is missing.")
            transactionExists = False
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Reads a property from the application object, creating that object on demand. A Nothing
    ''' value becomes an ApplicationException, which is logged and rethrown, so callers such as
    ''' initApplication stop. An empty string is returned as it is. With toUpper the value is
    ''' upper-cased, which lets callers compare against "TRUE".
    ''' </summary>
    Public Function GetXPlmProperty(key As String, Optional toUpper As Boolean = False) As String
        logStart(10)
        GetXPlmProperty = ""
        Try
            If (xplmApp Is Nothing) Then
                Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()
                xplmApp = xplmClassFact.Create()
            End If

            Dim strTmp As String = String.Empty
            strTmp = xplmApp.GetProperty(key)
            If strTmp Is Nothing Then
                Throw New ApplicationException(String.Format("Error getting xPLM Property ""{0}"". {1} Current process canceled!", key, vbCrLf))
            End If

            If toUpper Then strTmp = strTmp.ToUpper()
            GetXPlmProperty = strTmp
            log(10, String.Format("Looking for Property: ""{0}""- Result: {1}", key, strTmp))
        Catch ex As Exception
            log(10, String.Format("Missing XPlm-Property ""{0}""", key))
            Throw ex
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Message box that respects silent mode. In Silent mode nothing is shown, and defaultDlgResult
    ''' comes back as if the user had chosen it, so unattended runs continue. Otherwise an empty
    ''' caption is replaced first by a resource message and then by MessageBoxCaption, and the
    ''' user's choice is returned. If something throws after the default was assigned, the default
    ''' is returned; before that point, the result is No.
    ''' </summary>
    Public Function ShowMessageBox(ByVal text As String, ByVal caption As String, ByVal msgBoxButtons As MessageBoxButtons, ByVal msgBoxIcon As MessageBoxIcon, Optional defaultDlgResult As DialogResult = DialogResult.OK) As DialogResult
        ShowMessageBox = DialogResult.No
        Try
            logStart(10)
            log(10, "Message Box with title = " & caption & " and message = " & text & " is displayed.")

            'Check Silent-Mode in PDMP-Console
            If (MGlobal.errorHandlerType = ErrorHandlerType.Silent) Then
                log(10, "ErrorHandlerType = Silent! No messages will be displayed!")
                ShowMessageBox = defaultDlgResult
                Exit Function
            End If

            Dim showErrors As Integer = 1

            Dim bDefault As DialogResult = defaultDlgResult
            ShowMessageBox = bDefault

            If String.IsNullOrEmpty(caption) Then
                caption = xplmUtilities.GetMessage("PDMP0023")
                If String.IsNullOrEmpty(caption) Then caption = MessageBoxCaption
            End If

            If (showErrors <> 0) Then
                ShowMessageBox = MessageBox.Show(text, caption, msgBoxButtons, msgBoxIcon)
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Reads the shared error text from one of two stores, chosen by a property. If the property is
    ''' unset or not true, it reads the ErrorMessage field of the global service; if true, it reads
    ''' ErrorMessage.txt in the user's temp folder. The writer and the reset below use the same
    ''' switch and file name. Every exception is swallowed, so a missing file or a missing global
    ''' service simply gives Nothing.
    ''' </summary>
    Public Function getErrorMessageFromGlobalSource() As String
        getErrorMessageFromGlobalSource = Nothing
        Try
            logStart(10)

            If (xplmApp Is Nothing) Then
                Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()
                xplmApp = xplmClassFact.Create()
            End If

            Dim strTmp As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")
            ' GetBoolFromStringVal decides the store, so only "1" or "true" select the file.
            If String.IsNullOrEmpty(strTmp) OrElse GetBoolFromStringVal(strTmp) = False Then
                Dim pFc As XPlmComDataTypes.IFieldCollection
                pFc = xplmGlobalService.FieldCollection
                If (Not pFc Is Nothing) Then
                    getErrorMessageFromGlobalSource = pFc.getItemByName2("ErrorMessage")
                End If
            Else
                'Store error messages using global file, since setting this information via XModule.xml messes up, because
                'has addressing values templates in working directory. Setting values resets working directory correctly
                Using objReader As New System.IO.StreamReader(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ErrorMessage.txt"))
                    getErrorMessageFromGlobalSource = objReader.ReadToEnd
                End Using
            End If
        Catch ex As Exception
        Finally
            logEnd(10)
        End Try

        ' These entries are written after the logEnd in Finally, so they fall outside this
        ' method's Enter/Leave pair.
        If String.IsNullOrEmpty(getErrorMessageFromGlobalSource) Then
            log(10, "No error message found")
        Else
            log(10, "Error message found: " & getErrorMessageFromGlobalSource)
        End If
    End Function

    ''' <summary>
    ''' Appends one text to the store chosen by the same property as the reader. In field mode the
    ''' first call creates the ErrorMessage field, and later calls join with a newline. In file mode
    ''' each call appends a line. Two calls with "A" and "B" give "A", a newline and "B" either way,
    ''' and the file also ends in a newline. Failures are swallowed without logging.
    ''' </summary>
    Public Sub setErrorMessageToGlobalSource(errorConvertingFile As String)
        Try
            logStart(10)

            If (xplmApp Is Nothing) Then
                Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()
                xplmApp = xplmClassFact.Create()
            End If

            Dim strTmp As String = xplmApp.GetProperty("PDMPUseFileForErrorMessageTransfer")
            If String.IsNullOrEmpty(strTmp) OrElse GetBoolFromStringVal(strTmp) = False Then
                If xplmGlobalService Is Nothing Then
                    xplmGlobalService = New XPlmComService.CGlobalService
                End If

                ' The global service may have no field collection yet, so one is created before
                ' the field can be added.
                If xplmGlobalService.FieldCollection Is Nothing Then xplmGlobalService.FieldCollection = New XPlmComDataTypes.CFieldCollection
                Dim pField As XPlmComDataTypes.IField = xplmGlobalService.FieldCollection.getItemByName("ErrorMessage")
                If pField Is Nothing Then
                    pField = New XPlmComDataTypes.CField
                    pField.Name = "ErrorMessage"
                    pField.Value = errorConvertingFile
                    xplmGlobalService.FieldCollection.Add(pField)
                Else
                    pField.Value = pField.StringValue & Environment.NewLine & errorConvertingFile
                End If
            Else
                'Store error messages using global file, since setting this information via XModule.xml messes up, because
                'has addressing values templates in working directory. Setting values resets working directory correctly
                Using objWriter As New System.IO.StreamWriter(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ErrorMessage.txt"), True)
                    objWriter.WriteLine(errorConvertingFile)
                End Using
            End If
        Catch ex As Exception

        Finally
            logEnd(10)
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the file store by deleting the temp file; an ErrorMessage field kept in the
    ''' global service is not touched. Errors are swallowed.
    ''' </summary>
    Public Sub resetErrorMessageInGlobalSource()
        Try
            logStart(10)
            Dim strGlobalErrorFilePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ErrorMessage.txt")
            If xplmUtilities.FileExist2(strGlobalErrorFilePath) Then
                log(10, "Deleting error message file")
                System.IO.File.Delete(strGlobalErrorFilePath)
            End If
        Catch ex As Exception

        Finally
            logEnd(10)
        End Try
    End Sub

#End Region

#Region "Customized MUtilitiyFunctions"
    ''' <summary>
    ''' Only "1" and "true" in any letter case count as true. Nothing, empty, "yes", "2" or " true"
    ''' with a leading space all give False. Used throughout for flag fields and properties.
    ''' </summary>
    Public Function GetBoolFromStringVal(booleanString As String) As Boolean
        GetBoolFromStringVal = False
        logStart(10)
        If String.IsNullOrEmpty(booleanString) Then
            logEnd(10)
            Exit Function
        Else
            If Len(booleanString) = 1 AndAlso booleanString = "1" Then
                GetBoolFromStringVal = True
            ElseIf booleanString.ToLower = "true" Then
                GetBoolFromStringVal = True
            End If
            If GetBoolFromStringVal = True Then
                log(10, "Value was true")
            Else
                log(10, "Value was not true")
            End If
            logEnd(10)
        End If
    End Function
    ''' <summary>
    '''  Flat - Rekursive function to flat an xPLM XPlmDocument
    ''' </summary>
    ''' <param name="iDocument"></param>
    ''' <param name="DocumentList">XPlmDocumentCollection with flatened XPlmDocuments</param>
    ''' <param name="DocumentMultiList">XPlmMultiMapDocumentCollection the IXPlmMultiMapDocumentCollection is an efficient way to lookfor objects. The Key are three composite Key Values via the function createKey</param>
    ''' <param name="distinguishMembers"></param>
    ''' <param name="bottomToTopSort"></param>
    ''' <remarks></remarks>
    ''' DocumentList and DocumentMultiList contains all objects (XPlmDocuments)
    Public Sub Flat(ByRef iDocument As XPlmComDataTypes.IXPlmDocument, ByRef DocumentList As XPlmComDataTypes.CXPlmDocumentCollection, ByRef DocumentMultiList As XPlmComDataTypes.CXPlmMultiMapDocumentCollection, distinguishMembers As Boolean, Optional upperCaseKey As Boolean = False, Optional bottomToTopSort As Boolean = False)
        ' Walks the tree and fills both collections in place, creating them when they are passed
        ' as Nothing. The key is the lower-cased (with upperCaseKey upper-cased) ModelFullName
        ' followed by the lower-cased member name when distinguishMembers is set; "c:\w\bolt.prt" and "m8" give "c:\w\bolt.prtm8".
        ' The list gets only the first document per key, while the multimap keeps every
        ' occurrence. With bottomToTopSort children are added before their parent, otherwise the
        ' parent comes first. Errors go to errorhandler and leave the lists partly filled.
        Try
            logStart(7)
            'Init Document List
            If DocumentList Is Nothing Then DocumentList = New XPlmComDataTypes.CXPlmDocumentCollection
            'Init Document MultiList
            If DocumentMultiList Is Nothing Then DocumentMultiList = New XPlmComDataTypes.CXPlmMultiMapDocumentCollection

            ' A missing parameter list is reported through errorhandler inside this call only. In
            ' a recursive call, the parent loop goes on with the remaining siblings.
            If iDocument.ParameterList Is Nothing Then Throw New Exception("Passed Document for Flat Operation has no ParameterList")
            Dim mfn As String = iDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower
            If upperCaseKey Then mfn = mfn.ToUpper()

            Dim memberName As String = String.Empty
            If distinguishMembers Then memberName = iDocument.ParameterList.FieldCollection.getItemByName2("ModelMemberName").ToLower

            ' Order example for root R with children C1 (which has child G) and C2: top-down gives
            ' R, C1, G, C2, and bottom-up gives G, C1, C2, R.
            If bottomToTopSort Then
                If Not iDocument.Children Is Nothing Then
                    For Each child As XPlmComDataTypes.IXPlmDocument In iDocument.Children
                        Flat(child, DocumentList, DocumentMultiList, distinguishMembers, upperCaseKey, bottomToTopSort)
                    Next
                End If
                If DocumentMultiList.Find(mfn & memberName) Is Nothing Then
                    DocumentList.Add(iDocument)
                End If
                DocumentMultiList.Add(mfn & memberName, iDocument)
            Else
                If DocumentMultiList.Find(mfn & memberName) Is Nothing Then
                    DocumentList.Add(iDocument)
                End If
                DocumentMultiList.Add(mfn & memberName, iDocument)
                If Not iDocument.Children Is Nothing Then
                    For Each child As XPlmComDataTypes.IXPlmDocument In iDocument.Children
                        Flat(child, DocumentList, DocumentMultiList, distinguishMembers, upperCaseKey, bottomToTopSort)
                    Next
                End If
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the silent-mode property as an integer matching ErrorHandlerType: "1" selects Silent
    ''' and "0" NonSilent. Integer.TryParse writes 0 into the result on failure, so non-numeric text
    ''' also means NonSilent. Any other number reaches only errorhandler's log-only branch. Errors
    ''' are swallowed and keep NonSilent.
    ''' </summary>
    Private Function getErrorHandlerType() As Integer
        getErrorHandlerType = ErrorHandlerType.NonSilent
        Try
            logStart(10)
            If (xplmApp Is Nothing) Then
                Dim xplmClassFact As CXPlmClassFactory = New CXPlmClassFactory()
                xplmApp = xplmClassFact.Create()
            End If
            Dim strTmp As String = xplmApp.GetProperty("PDMPErrorSilent")
            If Not String.IsNullOrEmpty(strTmp) Then
                Integer.TryParse(strTmp, getErrorHandlerType)
            End If
        Catch ex As Exception
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Saves a model with the add-in's own post-save switches turned off, so this save does not
    ''' trigger the post-save handlers. When the file is not on disk yet, the user picks a folder
    ''' through browseForPath, the CAD working directory is set to it, and the returned path points
    ''' into that folder; otherwise the given path is returned. A cancelled browse gives Nothing,
    ''' which makes Path.Combine throw. Like every error here, that is only logged, the switches are
    ''' restored and the original path is returned.
    ''' </summary>
    Public Function CreoLocalSave(modelFullName As String) As String
        Dim savedFile As String
        ' The current switch values are captured before the Try, so Finally can restore them
        ' whatever fails.
        Dim tmpPostSaveAllEventEnabled As Boolean = PostSaveAllEventEnabled
        Dim tmpPostSaveEventEnabled As Boolean = PostSaveEventEnabled

        savedFile = modelFullName
        Try
            logStart(7)

            If Not xplmUtilities.FileExist2(modelFullName) Then
                Dim newParent As String = browseForPath()
                Dim fileName As String = xplmUtilities.GetNameByPath(modelFullName)
                Dim modelPath As String = IO.Path.Combine(newParent, fileName)
                xplmCAD.SetWorkingDirectory(xplmUtilities.GetPathByFullname(modelPath))
                savedFile = modelPath
            End If

            PostSaveAllEventEnabled = False
            PostSaveEventEnabled = False

            log(9, "Save " & modelFullName)
            xplmCAD.Save(modelFullName)
        Catch ex As Exception
            Dim errorMsg As String = FormatExceptionToString(ex)
            log(g_LogLevel_Production, errorMsg)
        Finally
            PostSaveAllEventEnabled = tmpPostSaveAllEventEnabled
            PostSaveEventEnabled = tmpPostSaveEventEnabled

            logEnd(7)
        End Try
        Return savedFile
    End Function

    ''' <summary>
    ''' Replaces the plain file with a numbered version file. The version file (for example
    ''' bolt.prt.3) is copied over the plain name (bolt.prt), overwriting it, and then deleted.
    ''' Nothing happens when the version file does not exist, and the ByRef arguments are not
    ''' changed. A failed copy or delete ends in errorhandler; a failed delete after a successful
    ''' copy leaves both files.
    ''' </summary>
    Public Sub ArrangeModelFullNameVersionToModelFullName(ByRef aModelFullNameVersion As String,
                                                          ByRef newModelFullName As String)
        Try
            logStart(7)
            If IO.File.Exists(aModelFullNameVersion) Then
                log(9, String.Format("Copy Version file ""{0}"" to Non-Version file ""{1}""", aModelFullNameVersion, newModelFullName))
                System.IO.File.Copy(aModelFullNameVersion, newModelFullName, True)

                log(9, String.Format("Delete Version file ""{0}""", aModelFullNameVersion))
                Try
                    IO.File.Delete(aModelFullNameVersion)
                Catch ex As Exception
                    Throw ex
                End Try
                If IO.File.Exists(aModelFullNameVersion) Then
                    log(9, String.Format("Delete Version file ""{0}"" failed!", aModelFullNameVersion))
                Else
                    log(9, String.Format("Delete Version file ""{0}"" done!", aModelFullNameVersion))
                End If
            End If

        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a CustomPropertiesFilter entry to the traverse options. Its value is the values of all
    ''' fields in the CustomPropertiesFilterDefinition transaction joined with semicolons, so values
    ''' Title and Number give "Title;Number". The filter collection is created when missing. A
    ''' definition that yields nothing or no fields returns True without a filter. False is returned
    ''' only when something throws, after errorhandler.
    ''' </summary>
    Public Function PrepareCustomPropertiesTraverseFilter(ByRef traverseOptions As CTraverseOptions) As Boolean
        PrepareCustomPropertiesTraverseFilter = False
        Try
            logStart(7)

            Dim customPropertiesString As String = String.Empty
            Dim customProperties As IParameterList

            customProperties = xplmUtilities.GetXmlParameterList(transactionXmlFile, "CustomPropertiesFilterDefinition", Nothing)

            If customProperties Is Nothing Then
                MUtilities.log(9, "No transaction =CustomPropertiesFilterDefinition= found!")
                Return True
            End If

            If customProperties.FieldCollection Is Nothing Then
                MUtilities.log(9, "FieldCollection in Transaction =CustomPropertiesFilterDefinition= is empty. No filtering possible")
                Return True
            End If

            If customProperties.FieldCollection.Count = 0 Then
                MUtilities.log(9, "FieldCollection in Transaction =CustomPropertiesFilterDefinition= is empty. No filtering possible")
                Return True
            End If

            For Each fd As CField In customProperties.FieldCollection
                If customPropertiesString.Length = 0 Then
                    customPropertiesString = String.Format("{0}", fd.StringValue)
                Else
                    customPropertiesString = String.Format("{0};{1}", customPropertiesString, fd.StringValue)
                End If
            Next

            If traverseOptions.Filter Is Nothing Then traverseOptions.Filter = New CFieldCollection
            traverseOptions.Filter.AddField("CustomPropertiesFilter", customPropertiesString)

            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Attaches collaboration data to documents the vault already knows. The first loop indexes the
    ''' list by lower-cased ModelFullName, with the first entry winning. The second loop takes each
    ''' document with FileID and FolderID set and FolderID not "-1". It runs SetCollaboration on the
    ''' indexed document with that document's parameters and copies the resulting XPlmCollaboration
    ''' fields to every occurrence of the name in the multimap. Documents without IDs are only
    ''' logged. Returns True, or False after errorhandler.
    ''' </summary>
    Public Function GetPlmKnownStatusForDocuments(ByRef documentList As CXPlmDocumentCollection, ByRef multidocumentList As CXPlmMultiMapDocumentCollection) As Boolean
        GetPlmKnownStatusForDocuments = False
        Try
            logStart(7)

            Dim pDocHash As New Generic.Dictionary(Of String, CXPlmDocument)
            For Each pxDoc As CXPlmDocument In documentList
                Dim key As String = pxDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                If Not pDocHash.ContainsKey(key.ToLower) Then
                    pDocHash.Add(key.ToLower, pxDoc)
                End If
            Next

            If Not documentList Is Nothing Then
                For Each pxDoc As CXPlmDocument In documentList
                    Dim fileID As String = pxDoc.ParameterList.FieldCollection.getItemByName2("FileID")
                    Dim folderID As String = pxDoc.ParameterList.FieldCollection.getItemByName2("FolderID")
                    If Not String.IsNullOrEmpty(fileID) AndAlso Not String.IsNullOrEmpty(folderID) AndAlso String.Compare(folderID, "-1") <> 0 Then
                        Dim key As String = pxDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                        Dim pxCollabDoc As CXPlmDocument = Nothing
                        If pDocHash.ContainsKey(key.ToLower) Then
                            pxCollabDoc = pDocHash(key.ToLower)
                        End If

                        If pxCollabDoc IsNot Nothing Then
                            SetCollaboration(pxCollabDoc, pxDoc.ParameterList)

                            If (Not multidocumentList Is Nothing) Then
                                ' The multimap is searched with the lower-cased name alone. That
                                ' matches the keys Flat builds with distinguishMembers and
                                ' upperCaseKey both off.
                                Dim theMultiCol As IXPlmMultiMapDocumentCollection = multidocumentList.Find(key.ToLower)
                                If (Not theMultiCol Is Nothing) Then
                                    Dim thePDoc As IXPlmDocument = theMultiCol.GetHeadElement()
                                    ' The multimap yields its entries one by one through
                                    ' GetHeadElement and GetNextElement until Nothing, and each
                                    ' occurrence gets its own clone of the collaboration fields.
                                    While (Not thePDoc Is Nothing)
                                        Dim collabStruct As XPlmComDataTypes.IStructure = thePDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")
                                        If collabStruct Is Nothing Then
                                            collabStruct = New CStructure
                                            collabStruct.Name = "XPlmCollaboration"
                                            thePDoc.ParameterList.StructureCollection.Add(collabStruct)
                                        End If

                                        ' Reads the XPlmCollaboration structure from the indexed
                                        ' document. If that structure is absent, this line throws
                                        ' and the method ends in errorhandler.
                                        collabStruct.FieldCollection.Update(pxCollabDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration").FieldCollection.clone)
                                        thePDoc = theMultiCol.GetNextElement()
                                    End While
                                End If
                            End If
                        Else
                            'Situation, that the checkin process has changed the name, the location or something else

                            Dim strBdr1 As New Text.StringBuilder
                            ' A document with IDs whose name is not in the index is logged
                            ' together with all indexed names, and the whole method stops through
                            ' an exception.
                            strBdr1.AppendLine("During check in PDMP ModelFullName was modified!")
                            strBdr1.AppendLine(String.Format("Now: {0}", key))
                            strBdr1.AppendLine("Available:")
                            Dim enumDocsCollab As Generic.Dictionary(Of String, CXPlmDocument).KeyCollection.Enumerator = pDocHash.Keys.GetEnumerator()
                            Try
                                While enumDocsCollab.MoveNext()
                                    Dim entry As String = enumDocsCollab.Current
                                    strBdr1.AppendLine(entry)
                                End While
                            Finally
                                enumDocsCollab.Dispose()
                            End Try

                            log(g_LogLevel_Production, strBdr1.ToString())
                            Throw New Exception("During check in PDMP ModelFullName was modified! See Details in Log!")
                        End If
                    Else
                        log(9, String.Format("PLM Unknown: {0}", pxDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")))
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Builds the collaboration record for one document and stores it as the document's
    ''' XPlmCollaboration structure. The record holds the document's ModelFullName field, a
    ''' ModelStamp from the utilities' file stamp of that path, and FileID and FolderID from the
    ''' given list. The setCollaboration transaction is filled from the given list's fields overlaid
    ''' with the record. Its result fields are merged back into the record before the record is
    ''' added to, or merged into, the structure. Returns False when the transaction yields nothing
    ''' or something throws.
    ''' </summary>
    Public Function SetCollaboration(iDoc As IXPlmDocument, IParameterList As IParameterList) As Boolean
        SetCollaboration = False
        Try
            logStart(7)

            Dim collabStructure As IStructure
            Dim collabParamList As CParameterList

            Dim collabFieldColl As CFieldCollection
            Dim modelPathField As IField
            Dim modelStampField As CField

            collabFieldColl = New CFieldCollection

            modelPathField = iDoc.ParameterList.FieldCollection.getItemByName("ModelFullName")

            modelStampField = New CField
            modelStampField.Name = "ModelStamp"
            modelStampField.Value = xplmUtilities.GetFileStamp(modelPathField.StringValue)

            collabFieldColl.Add(modelPathField)
            collabFieldColl.Add(modelStampField)
            collabFieldColl.Add(IParameterList.FieldCollection.getItemByName("FileID"))
            collabFieldColl.Add(IParameterList.FieldCollection.getItemByName("FolderID"))

            collabParamList = New CParameterList
            collabParamList.FieldCollection.Update(IParameterList.FieldCollection)
            collabParamList.FieldCollection.Update(collabFieldColl)

            Dim resultParamList As IParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "setCollaboration", collabParamList)
            If resultParamList Is Nothing Then Exit Function

            collabFieldColl.Update(resultParamList.FieldCollection)

            collabStructure = iDoc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration")

            If collabStructure Is Nothing Then
                collabStructure = New CStructure
                collabStructure.Name = "XPlmCollaboration"
                collabStructure.FieldCollection = collabFieldColl
                iDoc.ParameterList.StructureCollection.Add(collabStructure)
            Else
                collabStructure.FieldCollection.Update(collabFieldColl)
            End If

            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Unknown means no usable document, or a FileID that is empty or "0"; any other FileID counts
    ''' as known.
    ''' </summary>
    Public Function isPlmUnknown(aDoc As IXPlmDocument) As Boolean
        isPlmUnknown = True
        Try
            logStart(10)
            If aDoc Is Nothing OrElse aDoc.ParameterList Is Nothing OrElse aDoc.ParameterList.FieldCollection Is Nothing Then Exit Function
            Dim testValue As String = aDoc.ParameterList.FieldCollection.getItemByName2("FileID")
            If String.IsNullOrEmpty(testValue) OrElse String.Equals("0", testValue) Then
                Exit Function
            Else
                isPlmUnknown = False
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(10)
        End Try
    End Function
#End Region

#Region "ReloadCreoParametricInstance"
    ''' <summary>
    ''' Reloads a document's file. For a member (ModelMember true), the generic's name in
    ''' ModelMemberGenericName is reloaded instead of the member's own path. Delegates to the path
    ''' overload without waiting for the helper process.
    ''' </summary>
    Public Sub ReloadFileInCreoAsyn(ADoc As IXPlmDocument, fileToErase As String)
        Try
            logStart(7)

            Dim modelFullName As String = ""
            If GetBoolFromStringVal(ADoc.ParameterList.FieldCollection.getItemByName2("ModelMember")) Then
                modelFullName = ADoc.ParameterList.FieldCollection.getItemByName2("ModelMemberGenericName")
            Else
                modelFullName = ADoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            ReloadFileInCreoAsyn(modelFullName, fileToErase)

        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

    ''' <summary>
    ''' Asks an external helper to reload a model into this CAD session. The CAD version and an
    ''' optional environment suffix come from a fixed HKLM registry key. The helper is a batch file
    ''' under the XPlmRootDir folder named start_, version, suffix, -async.bat; version "7" with
    ''' suffix "_b" gives start_7_b-async.bat. If the key or its version value is missing, the
    ''' method ends in errorhandler before anything starts. The helper runs hidden without the shell
    ''' and is awaited only when waitForExit is set.
    ''' </summary>
    Public Sub ReloadFileInCreoAsyn(ByVal modelFullName As String, fileToErase As String, Optional waitForExit As Boolean = False)
        Try
            logStart(7)
            log(10, String.Format("Reloading {0}", modelFullName))
            ' The connector's connect id for this session is handed to the helper as its session
            ' argument.
            Dim creoParametricInstanceId As String = xplmCAD.GetProEngineerConnectId()
            log(10, String.Format("to Creo Parametric with session ID = {0}", creoParametricInstanceId))

            Dim creoVersion As String = String.Empty
            Dim creoEnvironmentVariable As String = String.Empty
            Dim RegistryPath As String = "SOFTWARE\Tellenix Systemes SolidWorks Corp\mcp"

            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegistryPath)
            If Not regKey Is Nothing Then
                creoVersion = CStr(regKey.GetValue("VERSION"))
                log(10, String.Format("Creo Parametric version is {0}", creoVersion))
                creoEnvironmentVariable = CStr(regKey.GetValue("ENV"))
                log(10, String.Format("Creo Parametric environment is {0}", creoEnvironmentVariable))
            End If

            If creoVersion.Trim().Length = 0 Then
                Throw New Exception(String.Format(GetResourceText("0043", "PDMP"), modelFullName))
            End If

            Dim creoAsyn As String = String.Empty
            ' An empty suffix gives the plain name start_<version>-async.bat.
            If creoEnvironmentVariable Is Nothing OrElse creoEnvironmentVariable.Trim().Length = 0 Then
                creoAsyn = Path.Combine(Environment.GetEnvironmentVariable("XPlmRootDir"), String.Format("start_{0}-async.bat", creoVersion))
            Else
                creoAsyn = Path.Combine(Environment.GetEnvironmentVariable("XPlmRootDir"), String.Format("start_{0}{1}-async.bat", creoVersion, creoEnvironmentVariable))
            End If
            log(9, String.Format("Path to asyn exe: {0}", creoAsyn))

            ' Tell Creo Parametric asyn application to reload this instance.
            Dim creoArguments As String = String.Format("""-reload={0}"" ""-sessionID={1}"" ""-modelfullnameToLoad={2}"" ""-modelfullnameToErase={3}""", "1", creoParametricInstanceId, modelFullName, fileToErase)
            log(9, String.Format("Arguments: {0}", creoArguments))
            Dim myProcess As Process = New Process()
            myProcess.StartInfo.FileName = creoAsyn
            myProcess.StartInfo.Arguments = creoArguments
            myProcess.StartInfo.CreateNoWindow = True
            myProcess.StartInfo.UseShellExecute = False
            myProcess.Start()
            If waitForExit Then
                myProcess.WaitForExit()
            End If
            log(7, String.Format("{0} process was started", creoAsyn))
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

#End Region

#Region "Windchill Eigenheit entfernen!!"

    ''' <summary>
    ''' Deletes numbered version files next to models. With the flag False, every file in the
    ''' model's folder is treated as a base name, and its siblings base.* are collected when their
    ''' last extension parses as a whole number. With the flag True, only siblings of the given
    ''' model are collected. Example: bolt.prt.1 and bolt.prt.2 are collected for bolt.prt, but
    ''' bolt.prt.bak is not. The list is kept free of duplicates. Each failed delete is only logged
    ''' and the rest continue; other errors go to errorhandler.
    ''' </summary>
    Public Sub EliminateCreoVersionFiles(activeDocModelFullName As String, eleminateOnlyVersionFilesForPassedModelFullName As Boolean)
        Try
            logStart(7)
            Dim strFiles() As String
            Dim lExt As Long
            Dim lFiles As New List(Of String)

            If Not eleminateOnlyVersionFilesForPassedModelFullName Then
                For Each strFile As String In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(activeDocModelFullName), "*.*")
                    strFiles = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(strFile), IO.Path.GetFileName(strFile) & ".*")
                    If Not strFiles Is Nothing AndAlso strFiles.Length > 0 Then
                        For Each versionFile As String In strFiles
                            Dim strExt As String = String.Empty
                            lExt = -1
                            ' The base.* pattern can return the base file itself, which must not
                            ' be deleted, hence the case-insensitive skip.
                            If versionFile.ToUpper() = strFile.ToUpper() Then
                                log(9, String.Format("VersionFile ({0}) via {0}.* filter And file ({1}) In directory via *.* filter are equal!", versionFile, strFile))
                                Continue For
                            End If
                            strExt = IO.Path.GetExtension(versionFile).Replace(".", "")
                            log(9, String.Format("version file  ({0}) extension Is: {1}", versionFile, strExt))
                            If Long.TryParse(strExt, lExt) Then
                                If Not lFiles.Contains(versionFile) Then
                                    lFiles.Add(versionFile)
                                End If
                            Else
                                log(9, String.Format("No version file  ({0}) found. Extension ""{1}"" invalid ", versionFile, strExt))
                            End If
                        Next
                    End If
                Next
            Else
                strFiles = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(activeDocModelFullName), IO.Path.GetFileName(activeDocModelFullName) & ".*")
                If Not strFiles Is Nothing AndAlso strFiles.Length > 0 Then
                    For Each versionFile As String In strFiles
                        If versionFile.ToUpper() = activeDocModelFullName.ToUpper() Then
                            log(9, String.Format("VersionFile ({0}) via {0}.* filter and file ({1}) in directory via *.* filter are equal!", versionFile, activeDocModelFullName))
                            Continue For
                        End If
                        Dim strExt As String = String.Empty
                        lExt = -1
                        strExt = IO.Path.GetExtension(versionFile).Replace(".", "")
                        log(9, String.Format("version file  ({0}) extension is: {1}", versionFile, strExt))
                        If Long.TryParse(strExt, lExt) Then
                            If Not lFiles.Contains(versionFile) Then
                                lFiles.Add(versionFile)
                            End If
                        Else
                            log(3, String.Format("No version file  ({0}) found. Extension ""{1}"" invalid ", versionFile, strExt))
                        End If
                    Next
                End If
            End If

            ' Deletion starts only after all collecting is done, so the folder listings are not
            ' changed while they are being read.
            If Not lFiles Is Nothing AndAlso lFiles.Count > 0 Then
                For Each strFile As String In lFiles
                    Try
                        log(9, String.Format("EleminateCreoVersionFiles: Delete file ""{0}""", strFile))
                        System.IO.File.Delete(strFile)
                    Catch ex As Exception
                        log(9, String.Format("EleminateCreoVersionFiles: Can't delete file ""{0}""{1}{2}", strFile, vbCrLf, FormatExceptionToString(ex)))

                    End Try
                Next
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

#End Region

#Region ". syntax special functions"

    ''' <summary>
    ''' A version file splits on dots into at least three parts. Its last part must be numeric, and
    ''' its second-to-last part must be one of the CAD data extensions. C:\w\bolt.prt.12 passes;
    ''' bolt.prt has only two parts, and bolt.txt.3 has the wrong type. Only the last two parts
    ''' matter, so dots in folder names do no harm.
    ''' </summary>
    Public Function IsCreoVersionFile(testfile As String) As Boolean
        ' version files have extension like prt.#
        ' Rules should include at lease filename .extension . version
        IsCreoVersionFile = False
        Dim sSplit() As String = testfile.Split(".".ToCharArray(), StringSplitOptions.None)
        Dim lLen As Integer = sSplit.Length
        If lLen > 2 _
            AndAlso IsNumeric(sSplit(lLen - 1)) _
            AndAlso isCreoParametricDataFileExtension(sSplit(lLen - 2)) Then
            IsCreoVersionFile = True
        End If
    End Function

    ''' <summary>
    ''' Same test as the version-file check above. When it passes, the last part is dropped, so
    ''' bolt.prt.12 gives bolt.prt; any other name is returned unchanged.
    ''' </summary>
    Public Function removeVersionExtension(testfile As String) As String
        removeVersionExtension = testfile
        ' version files have extension like prt.#
        ' Rules should include at lease filename .extension . version
        Dim sSplit() As String = testfile.Split(".".ToCharArray(), StringSplitOptions.None)
        Dim lLen As Integer = sSplit.Length
        If lLen > 2 _
            AndAlso IsNumeric(sSplit(lLen - 1)) _
            AndAlso isCreoParametricDataFileExtension(sSplit(lLen - 2)) Then
            removeVersionExtension = String.Join(".", sSplit, 0, lLen - 1)
        End If
    End Function

#End Region

#Region "Interactive Menu in Creo Parametric"

    ''' <summary>
    ''' Brings the window of a given model forward. An empty name does nothing, and failures are
    ''' swallowed without logging.
    ''' </summary>
    Public Sub ActivateCreoParametricWindow(modelFullName As String)
        Try
            logStart(7)
            If Not String.IsNullOrEmpty(modelFullName) Then
                xplmCAD.ActivateWindow(modelFullName)
            End If
        Catch ex As Exception

        Finally
            logEnd(7)
        End Try
    End Sub

    ''' <summary>
    ''' Passes an empty name to the CAD connector. Unlike the model overload above, failures here go
    ''' to errorhandler.
    ''' </summary>
    Public Sub ActivateCreoParametricAnyWindow()
        Try
            logStart(7)
            xplmCAD.ActivateWindow("")
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the vault search tool after making sure a vault session exists. A running process
    ''' named Search whose file description contains the expected product text is restored and
    ''' brought to the front, and the method then returns False without further steps. Otherwise:
    ''' with no tool path configured, the showSearchTool transaction is invoked; a configured path
    ''' that does not exist shows an error box; an existing one is started for the current vault.
    ''' The CAD window is then reactivated and True returned.
    ''' </summary>
    Public Function openPdmpToolForSearching() As Boolean
        openPdmpToolForSearching = False
        Try
            logStart(g_LogLevel_BugTracing)
            If connect() = False Then Exit Function
            Dim processes = Process.GetProcessesByName("Search")

            If processes.Count > 0 Then
                For Each oProc As Process In processes
                    ' Reading MainModule of a process the caller may not inspect throws, which
                    ' ends the method in errorhandler.
                    Dim oProcInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(oProc.MainModule.FileName)
                    If oProcInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(oProcInfo.FileDescription) AndAlso oProcInfo.FileDescription.ToUpper().Contains("SOLIDWORKS PDM") Then
                        ' nCmdShow 1 is the Win32 SW_SHOWNORMAL value, which restores a minimized
                        ' window before it is brought to the foreground.
                        ShowWindow(oProc.MainWindowHandle.ToInt32, 1)
                        SetForegroundWindow(oProc.MainWindowHandle)
                        Exit Function
                    End If
                Next
            Else
                log(7, "Search process is not found.")
            End If

            ' Nothing and empty both mean that the transaction is used instead of a direct start.
            Dim exePath As String = xplmApp.GetProperty("PDMPPathToSearchTool")
            If String.IsNullOrEmpty(exePath) Then
                Dim thePDoc As IXPlmDocument = New CXPlmDocument()
                Dim theHeadDocPlst As IParameterList
                theHeadDocPlst = xplmUtilities.GetXmlParameterList(transactionXmlFile, "showSearchTool", Nothing)
                thePDoc.ParameterList = theHeadDocPlst
                xplmPLM.InvokeMethod(thePDoc)
            ElseIf Not My.Computer.FileSystem.FileExists(exePath) Then
                ' After this box the method still reactivates the CAD window and returns True.
                ShowMessageBox(GetResourceText("0081", "PDMP"), GetResourceText("0027", "PDMP"), MessageBoxButtons.OK, MessageBoxIcon.Error, DialogResult.OK)
            Else
                Dim startInfo As New ProcessStartInfo()
                ' The vault name stored by connect is passed on the command line.
                startInfo.Arguments = String.Format("/V:{0} /HP", CurrentVaultName)
                startInfo.FileName = exePath
                Dim pr As Process = New Process()
                pr.StartInfo = startInfo
                pr.Start()
            End If
            ActivateCreoParametricAnyWindow()
            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

    ''' <summary>
    ''' Shows the current model in the file explorer inside the local vault folder. The target is
    ''' the first selected component, or the active document when nothing is selected, and it must
    ''' pass the vault check; otherwise the CAD window is reactivated and False returned. connect
    ''' runs with the model path so the matching vault folder is known. When that folder exists,
    ''' explorer is run with /select on the model file, or on the folder entry when the model file
    ''' is missing. True is also returned when the folder does not exist.
    ''' </summary>
    Public Function openPDMPVault() As Boolean
        openPDMPVault = True
        Try
            logStart(g_LogLevel_BugTracing)
            Dim strTmp As String = String.Empty
            Dim pXplmDocColl As XPlmComDataTypes.IXPlmDocumentCollection = xplmCAD.GetSelectedComponents()

            If pXplmDocColl Is Nothing OrElse pXplmDocColl.Count < 1 Then
                strTmp = xplmCAD.GetActiveDocument()
            Else
                ' Component collections are indexed from 1.
                strTmp = pXplmDocColl(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim activeDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(strTmp)
            If activeDoc Is Nothing Then
                log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
                ActivateCreoParametricWindow(strTmp)
                openPDMPVault = False
            End If

            If openPDMPVault Then
                Dim modelFullName As String = activeDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                ' connect may disconnect and reconnect here when the model lies outside the
                ' current vault folder.
                If (connect(modelFullName) = False) Then Return False
                If IO.Directory.Exists(MGlobal.LocalVaultDir) Then
                    Dim browsingFile As String = MGlobal.LocalVaultDir & "\."
                    If Not String.IsNullOrEmpty(modelFullName) Then
                        If xplmUtilities.FileExist2(modelFullName) Then
                            log(7, "Open PDMP Vault for file " & modelFullName)
                            browsingFile = modelFullName
                        Else
                            log(7, String.Format("Open PDMP Vault fails since file {0} does not exist", modelFullName))
                        End If
                    Else
                        log(7, "Open PDMP Vault displays the vault base directory (ModelFullName is NOTHING)")
                    End If
                    Dim strCmd As String = String.Format("explorer /select,""{0}""", browsingFile)
                    xplmUtilities.Exec(strCmd, 5)
                    openPDMPVault = True
                End If
                ActivateCreoParametricWindow(strTmp)
            Else
                log(g_LogLevel_BugTracing, "Select in Explorer without current object is not possible.")
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function

#End Region

#Region "PDMP Major Transactions for Creo Parametric"

    ''' <summary>
    ''' getFileDetail - Transaction that gets file details for xPLM
    ''' </summary>
    ''' <param name="aDocs"></param>
    ''' <returns>aDocs</returns>
    ''' <remarks></remarks>
    Public Function getFileDetails(aDocs As IXPlmDocumentCollection) As IXPlmDocumentCollection
        ' Runs getFileDetails with one getFileDetail child per input. It returns the result's
        ' children as a separate collection rather than merging them into the inputs. Unlike the
        ' bulk variant, it neither checks for missing definitions nor filters files, and
        ' exceptions are rethrown to the caller instead of going to errorhandler.
        Try
            logStart(7)

            Dim pXPlmDocHead As IXPlmDocument
            pXPlmDocHead = New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetails", Nothing)

            log(9, "HEADDOCUMENT")
            log(9, pXPlmDocHead)

            For Each pXPlmDoc As CXPlmDocument In aDocs
                Dim pXPlmDocChild As IXPlmDocument
                pXPlmDocChild = New CXPlmDocument
                pXPlmDocChild.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetail", pXPlmDoc)
                ' The children collection is created when the first child is added.
                If pXPlmDocHead.Children Is Nothing Then pXPlmDocHead.Children = New CXPlmDocumentCollection
                pXPlmDocHead.Children.Add(pXPlmDocChild)

                log(9, "CHILDDOCUMENT")
                log(9, pXPlmDocChild)
            Next

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(pXPlmDocHead)
            If pXPlmDocResult Is Nothing Then
                Return Nothing
            Else
                Return pXPlmDocResult.Children
            End If
        Catch ex As Exception
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Fills each input document with vault file details. First, members get their ModelFullName
    ''' rewritten to the generic's path, which changes the inputs. Only documents whose file exists
    ''' on disk are sent, each as a getFileDetailBulk child, marked generic where needed. Result
    ''' children are matched to that filtered list by position, and a FileID of "0" is blanked
    ''' before merging, so files the vault does not know end up with an empty FileID. Returns False
    ''' when a definition yields nothing, when the call returns Nothing, or after errorhandler.
    ''' </summary>
    Public Function getFileDetailsBulk(docColl As IXPlmDocumentCollection) As Boolean
        getFileDetailsBulk = False
        Try
            logStart(7)

            Dim headDoc As IXPlmDocument = New CXPlmDocument
            headDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetailsBulk", Nothing)

            If headDoc.ParameterList Is Nothing Then
                Return False
            End If

            log(9, "HEADDOCUMENT")
            log(9, headDoc)

            'ModelFullname to Configuration mapping
            For Each element As IXPlmDocument In docColl
                Dim strModelMember As String = element.ParameterList.FieldCollection.getItemByName2("ModelMember")
                If Not String.IsNullOrEmpty(strModelMember) And GetBoolFromStringVal(strModelMember) Then
                    Dim fdModelFullName As IField = element.ParameterList.FieldCollection.getItemByName("ModelFullName")
                    ' The generic path comes from ModelGenericFullName, or else is assembled from
                    ' ModelPath, ModelGenericName and ModelType2.
                    Dim modelFullName As String = inquireModelFullNameOfGeneric(element)
                    If Not String.IsNullOrEmpty(modelFullName) Then
                        fdModelFullName.Value = modelFullName
                        log(10, "Member: Set ModelFullName to " & fdModelFullName.StringValue)
                    End If
                End If
            Next

            Dim xplmDocColl As IXPlmDocumentCollection = New CXPlmDocumentCollection
            For Each child As IXPlmDocument In docColl
                ' Files missing on disk are left out here, so their input documents get no result
                ' fields at all.
                If IO.File.Exists(child.ParameterList.FieldCollection.getItemByName2("ModelFullName")) Then
                    xplmDocColl.Add(child)
                End If
            Next

            For Each child As XPlmComDataTypes.IXPlmDocument In xplmDocColl
                Dim childHead As IXPlmDocument = New CXPlmDocument
                childHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetailBulk", child)
                If childHead.ParameterList Is Nothing Then
                    Return False
                Else
                    'adapt Generic information
                    adaptModelGenericInformation(child, childHead)
                    If headDoc.Children Is Nothing Then headDoc.Children = New CXPlmDocumentCollection
                    headDoc.Children.Add(childHead)
                    log(9, "CHILDDOCUMENT")
                    log(9, childHead)
                End If
            Next

            Dim resultDoc As IXPlmDocument
            resultDoc = xplmPLM.InvokeMethod(headDoc)
            headDoc = Nothing
            If resultDoc Is Nothing Then
                Return False
            End If

            logInvokeResult(10, resultDoc)

            If resultDoc.Children IsNot Nothing Then
                Dim maxCoord As Integer = resultDoc.Children.Count
                ' Matching is by 1-based position: the result must list its children in the same
                ' order as the filtered request, not the original collection.
                For coord As Integer = 1 To maxCoord
                    Dim pResultDocChild As IXPlmDocument = resultDoc.Children.Item(coord)
                    Dim pXPlmDocChild As IXPlmDocument = xplmDocColl.Item(coord)
                    Dim pField3 = pResultDocChild.ParameterList.FieldCollection.getItemByName("FileID")
                    'l = 0 show, that PLM unknown this file!
                    If String.Equals(pField3.StringValue, "0") Then
                        pField3.Value = ""
                    End If

                    pXPlmDocChild.ParameterList.FieldCollection.Update(pResultDocChild.ParameterList.FieldCollection)
                Next
            End If

            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Fills local and latest version fields for each input. Unlike the positional merges, results
    ''' are matched by a "FolderID:FileID" key built from the inputs before the call, for example
    ''' "12:345", and the first input wins for duplicate keys. Inputs without IDs all share the key
    ''' ":", so a result without IDs would be merged into the first of them. Returns False when a
    ''' definition yields nothing, when the call returns Nothing, or after errorhandler.
    ''' </summary>
    Public Function getLocalVersions(docColl As IXPlmDocumentCollection) As Boolean
        getLocalVersions = False
        Try
            ' The nullable Enabled value counts as False while no log manager exists.
            If comLog?.Enabled Then
                logStart(g_LogLevel_BugTracing)
            End If

            Dim headDoc As IXPlmDocument = New CXPlmDocument
            headDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getLocalVersions", Nothing)

            If headDoc.ParameterList Is Nothing Then
                Return False
            End If

            For Each element As IXPlmDocument In docColl
                Dim childHead As IXPlmDocument = New CXPlmDocument
                childHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getLocalVersion", element)
                If childHead.ParameterList Is Nothing Then
                    Return False
                Else
                    If headDoc.Children Is Nothing Then headDoc.Children = New CXPlmDocumentCollection
                    headDoc.Children.Add(childHead)
                End If
            Next

            'Generate Hashtable of resultDoc
            Dim hshFiles As New Generic.Dictionary(Of String, IXPlmDocument)
            For Each element As IXPlmDocument In docColl
                Dim fileID As String = element.ParameterList.FieldCollection.getItemByName2("FileID")
                Dim folderID As String = element.ParameterList.FieldCollection.getItemByName2("FolderID")

                ' Built before the call, so input documents can be found by the IDs in the result.
                If Not hshFiles.ContainsKey(folderID & ":" & fileID) Then hshFiles.Add(folderID & ":" & fileID, element)
            Next

            Dim resultDoc As IXPlmDocument
            resultDoc = xplmPLM.InvokeMethod(headDoc)
            headDoc = Nothing
            If resultDoc Is Nothing Then
                Return False
            End If

            logInvokeResult(10, resultDoc)

            If resultDoc.Children IsNot Nothing Then
                For Each element As IXPlmDocument In resultDoc.Children
                    Dim fileID As String = element.ParameterList.FieldCollection.getItemByName2("FileID")
                    Dim folderID As String = element.ParameterList.FieldCollection.getItemByName2("FolderID")

                    If hshFiles.ContainsKey(folderID & ":" & fileID) Then
                        Dim tmp As IXPlmDocument = hshFiles(folderID & ":" & fileID)
                        If Not tmp Is Nothing Then
                            tmp.ParameterList.FieldCollection.Update(element.ParameterList.FieldCollection)
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            If comLog?.Enabled Then
                logEnd(g_LogLevel_BugTracing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' getVariables - Transaction that gets variables of file for xPLM
    ''' </summary>
    ''' <param name="docColl"></param>
    ''' <returns>docColl</returns>
    ''' <remarks></remarks>
    Public Function getFileVariables(docColl As IXPlmDocumentCollection) As Boolean
        ' Reads file variables with one getVariable child per input, marked generic where needed.
        ' Result children are merged back into the inputs by 1-based position. There is no
        ' existence filter, so the result must line up with the full input collection. Returns
        ' False when a definition yields nothing, when the call returns Nothing, or after
        ' errorhandler.
        getFileVariables = False
        Try
            logStart(7)

            Dim pXPlmDocHead As IXPlmDocument
            pXPlmDocHead = New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getVariables", Nothing)

            If pXPlmDocHead.ParameterList Is Nothing Then
                Return False
            End If

            log(9, "HEADDOCUMENT")
            log(9, pXPlmDocHead)

            For Each pXPlmDoc As IXPlmDocument In docColl
                Dim pXPlmDocChild As IXPlmDocument
                pXPlmDocChild = New CXPlmDocument
                pXPlmDocChild.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getVariable", pXPlmDoc)
                If pXPlmDocChild.ParameterList Is Nothing Then
                    Return False
                Else
                    'adapt Generic information
                    adaptModelGenericInformation(pXPlmDoc, pXPlmDocChild)
                    If pXPlmDocHead.Children Is Nothing Then pXPlmDocHead.Children = New CXPlmDocumentCollection
                    pXPlmDocHead.Children.Add(pXPlmDocChild)
                    log(9, "CHILDDOCUMENT")
                    log(9, pXPlmDocChild)
                End If
            Next

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(pXPlmDocHead)
            pXPlmDocHead = Nothing
            If pXPlmDocResult Is Nothing Then
                Return False
            End If

            logInvokeResult(10, pXPlmDocResult)

            If pXPlmDocResult.Children IsNot Nothing Then
                Dim maxCoord As Integer = pXPlmDocResult.Children.Count
                For coord As Integer = 1 To maxCoord
                    Dim pResultDocChild As IXPlmDocument = pXPlmDocResult.Children.Item(coord)
                    Dim pXPlmDocChild As IXPlmDocument = docColl.Item(coord)
                    pXPlmDocChild.ParameterList.FieldCollection.Update(pResultDocChild.ParameterList.FieldCollection)
                Next
            End If
            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Checks one right for one path. The path is wrapped in a one-document collection,
    ''' getRightsForFiles fills it, and the field named by accessRight in the Rights structure is
    ''' read with GetBoolFromStringVal. When the query fails, no structure is attached and the
    ''' answer is False.
    ''' </summary>
    Public Function hasRights(mfn As String, accessRight As String) As Boolean
        hasRights = False
        Dim docColl As IXPlmDocumentCollection = New CXPlmDocumentCollection()
        Dim xplmDoc As IXPlmDocument = New CXPlmDocument
        Dim plist As IParameterList = New CParameterList
        Dim flist As IFieldCollection = New CFieldCollection

        flist.AddField("ModelFullName", mfn)
        plist.FieldCollection = flist
        xplmDoc.ParameterList = plist

        docColl.Add(xplmDoc)
        getRightsForFiles(docColl)

        ' Item(1) is the single document added above.
        Dim rightsStruct As IStructure = docColl.Item(1).ParameterList.getStructure("Rights")
        If Not rightsStruct Is Nothing AndAlso Not rightsStruct.FieldCollection Is Nothing Then
            If GetBoolFromStringVal(rightsStruct.FieldCollection.getItemByName2(accessRight)) Then
                hasRights = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Runs getRightsForFiles for each input and matches results by 1-based position. Each result
    ''' child's fields are merged into its input, and the child's Rights structure is added to the
    ''' input's structures. Returns False when a definition yields nothing, when the call returns
    ''' Nothing, or after errorhandler.
    ''' </summary>
    Public Function getRightsForFiles(docColl As IXPlmDocumentCollection) As Boolean
        getRightsForFiles = False
        Try
            logStart(7)

            Dim headDoc As IXPlmDocument
            headDoc = New CXPlmDocument
            headDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getRightsForFiles", Nothing)

            If headDoc.ParameterList Is Nothing Then
                Return False
            End If

            log(9, "HEADDOCUMENT")
            log(9, headDoc)

            For Each element As IXPlmDocument In docColl
                Dim childDoc As IXPlmDocument
                childDoc = New CXPlmDocument
                childDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getRightsForFile", element)
                If childDoc.ParameterList Is Nothing Then
                    Return False
                Else
                    If headDoc.Children Is Nothing Then headDoc.Children = New CXPlmDocumentCollection
                    headDoc.Children.Add(childDoc)
                    log(9, "CHILDDOCUMENT")
                    log(9, childDoc)
                End If
            Next

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(headDoc)
            headDoc = Nothing

            If pXPlmDocResult Is Nothing Then
                Return False
            End If

            If pXPlmDocResult.Children IsNot Nothing Then
                Dim maxCoord As Integer = pXPlmDocResult.Children.Count
                For coord As Integer = 1 To maxCoord
                    Dim pResultDocChild As IXPlmDocument = pXPlmDocResult.Children.Item(coord)
                    Dim pDoc As IXPlmDocument = docColl.Item(coord)
                    pDoc.ParameterList.FieldCollection.Update(pResultDocChild.ParameterList.FieldCollection)
                    pDoc.ParameterList.StructureCollection.Add(pResultDocChild.ParameterList.getStructure("Rights"))
                Next
            End If
            Return True
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' getDatacardVariable - Transaction that gets Datacard variables of file for xPLM
    ''' </summary>
    ''' <param name="modelFullName"></param>
    ''' <returns>result document</returns>
    ''' <remarks></remarks>
    Public Function getDataCardVariables(modelFullName As String) As IXPlmDocument
        ' Gets data card variables, cached per folder and extension. The key is the folder part of
        ' the path, a dash and the extension, so all files of one type in one folder share a
        ' single result. A Nothing result is cached too and returned for later files of that kind.
        ' Nothing is returned without caching when the per-file definition yields nothing, or
        ' after an exception has gone to errorhandler.
        Try
            logStart(7)

            Dim fileExtension As String = xplmUtilities.GetExtension(modelFullName)
            Dim dicKey As String = xplmUtilities.GetPathByFullname(modelFullName) & "-" & fileExtension
            ' A cache hit returns the stored document, which may be Nothing.
            If ExtensionToDataCardVariablesDictionary.ContainsKey(dicKey) Then
                getDataCardVariables = ExtensionToDataCardVariablesDictionary.Item(dicKey)
                Exit Function
            End If

            Dim oneFileAttributes As IXPlmDocument = New CXPlmDocument()
            oneFileAttributes.ParameterList = New CParameterList()
            oneFileAttributes.ParameterList.FieldCollection.AddField("ModelFullName", modelFullName)
            oneFileAttributes.ParameterList.FieldCollection.AddField("FileExtension", fileExtension)

            Dim resultDoc As IXPlmDocument = Nothing

            Dim sourceAttributes As IXPlmDocument = New CXPlmDocument()
            Dim destinationAttributes As IXPlmDocument = New CXPlmDocument()

            sourceAttributes.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getDataCardVariables", Nothing)
            destinationAttributes.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getDataCardVariable", oneFileAttributes)
            If destinationAttributes.ParameterList Is Nothing Then
                log(g_LogLevel_Debug, "Transaction 'getDataCardVariable' does not supply any information.")
                Return Nothing
            End If
            log(3, String.Format("Result mapping for getDataCardVariable: {0}{1}", vbCrLf, destinationAttributes.ParameterList.toString))

            sourceAttributes.Children = New CXPlmDocumentCollection
            sourceAttributes.Children.Add(destinationAttributes)

            ' Building the log text runs in its own Try, so a failing toString cannot stop the
            ' transaction.
            Try
                Dim sbInput As New System.Text.StringBuilder
                sbInput.AppendLine("Calling PDMP_GET_DATACARD_VARIABLES with following input:")
                sbInput.AppendLine(String.Format("Father-Input: {0}{1}", vbCrLf, sourceAttributes.ParameterList.toString))
                sbInput.AppendLine(String.Format("Child-Input: {0}{1}", vbCrLf, destinationAttributes.ParameterList.toString))
                log(3, sbInput.ToString)
            Catch ex As Exception
                log(3, "Exception when generating input string for getDataCardVariables")
            End Try

            resultDoc = xplmPLM.InvokeMethod(sourceAttributes)
            If Not resultDoc Is Nothing AndAlso Not resultDoc.ParameterList Is Nothing Then
                log(3, String.Format("pOutputDoc Data for getDataCardVariables: {0}{1}", vbCrLf, resultDoc.ParameterList.toString))
            Else
                log(3, "getDataCardVariables does not provide any information")
            End If

            ' Reached only for keys the check above found absent, so Add does not meet a duplicate
            ' here.
            ExtensionToDataCardVariablesDictionary.Add(dicKey, resultDoc)
            Return resultDoc

        Catch ex As Exception
            errorhandler(exception:=ex)

            Return Nothing
        Finally
            logEnd(7)
        End Try
    End Function

#Region "4 Transactions for add rows"

    ''' <summary>
    ''' Asks the vault to fetch each input file into the local cache. The result content is not
    ''' read; True only means the call returned a document. False is returned when it returns
    ''' Nothing, or after errorhandler.
    ''' </summary>
    Public Function getFilesInLocalCache(aDocColl As IXPlmDocumentCollection) As Boolean
        getFilesInLocalCache = False
        Try
            logStart(7)

            Dim pXPlmDocHead As IXPlmDocument
            pXPlmDocHead = New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFilesInLocalCache", Nothing)

            log(9, "HEADDOCUMENT")
            log(9, pXPlmDocHead)

            For Each pXPlmDoc As IXPlmDocument In aDocColl
                Dim pXPlmDocChild As IXPlmDocument = New CXPlmDocument
                Dim pXplmPLst As IParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileInLocalCache", pXPlmDoc)

                pXPlmDocChild.ParameterList = pXplmPLst
                If pXPlmDocHead.Children Is Nothing Then pXPlmDocHead.Children = New CXPlmDocumentCollection
                pXPlmDocHead.Children.Add(pXPlmDocChild)

                log(9, "CHILDDOCUMENT")
                log(9, pXPlmDocChild)
            Next

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(pXPlmDocHead)

            If Not pXPlmDocResult Is Nothing Then
                log(9, "Local files retrieved successfully.")
                Return True
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one file from the vault through deleteFiles, with a single deleteFile child built
    ''' from the path, and returns the raw result. Exceptions are logged and rethrown, so the caller
    ''' decides how to report them.
    ''' </summary>
    Public Function DeleteFileInSolidWorksPDM(fileToDelete As String) As IXPlmDocument
        Try
            logStart(7)

            'Daten: HeadDocument
            Dim pXPlmDocHead As New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "deleteFiles", Nothing)
            log(9, "HEADDOCUMENT of deleteFiles")
            log(9, pXPlmDocHead)

            'Daten: ChildDocument
            Dim pParameterListChild As New CXPlmDocument
            pParameterListChild.ParameterList = New CParameterList
            Dim childFieldColl As New CFieldCollection
            childFieldColl.AddField("ModelFullName", fileToDelete)
            pParameterListChild.ParameterList.FieldCollection = childFieldColl

            Dim pXPlmDocChild As New CXPlmDocument
            pXPlmDocChild.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "deleteFile", pParameterListChild)

            If pXPlmDocHead.Children Is Nothing Then
                pXPlmDocHead.Children = New CXPlmDocumentCollection
            End If
            pXPlmDocHead.Children.Add(pXPlmDocChild)

            log(9, "CHILDDOCUMENT of deleteFiles")
            log(9, pXPlmDocChild)
            log(10, "Calling PDMP Delete command.")

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(pXPlmDocHead)
            log(10, "Calling PDMP Delete command ready.")
            Return pXPlmDocResult

        Catch ex As Exception
            log(9, "Exception during PDMP Delete: " & ex.ToString)
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Asks the vault where one file is used. The answer is read two levels down: the first child
    ''' of the result holds the referencing documents as its children. When either level is empty,
    ''' an empty collection is returned. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function GetWhereUsed(modelFullName As String) As IXPlmDocumentCollection
        Try
            logStart(7)

            Dim pXPlmDocHead As New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getWhereUsedFromFiles", Nothing)
            log(9, "HEADDOCUMENT of getWhereUsed")
            log(9, pXPlmDocHead)

            Dim pParameterListChild As New CXPlmDocument
            pParameterListChild.ParameterList = New CParameterList
            Dim childFieldColl As New CFieldCollection
            childFieldColl.AddField("ModelFullName", modelFullName)
            pParameterListChild.ParameterList.FieldCollection = childFieldColl

            Dim pXPlmDocChild As New CXPlmDocument
            pXPlmDocChild.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getWhereUsedFromFile", pParameterListChild)

            If pXPlmDocHead.Children Is Nothing Then
                pXPlmDocHead.Children = New CXPlmDocumentCollection
            End If
            pXPlmDocHead.Children.Add(pXPlmDocChild)

            log(9, "CHILDDOCUMENT of renameFiles")
            log(9, pXPlmDocChild)

            Dim pXPlmDocResult As IXPlmDocument
            pXPlmDocResult = xplmPLM.InvokeMethod(pXPlmDocHead)
            Dim resultDocColl As IXPlmDocumentCollection = New CXPlmDocumentCollection
            If pXPlmDocResult.Children IsNot Nothing AndAlso pXPlmDocResult.Children.Count > 0 Then
                Dim childDoc As IXPlmDocument = pXPlmDocResult.Children.Item(1)
                If childDoc.Children IsNot Nothing AndAlso childDoc.Children.Count > 0 Then
                    resultDocColl = childDoc.Children
                End If
            End If

            Return resultDocColl
        Catch ex As Exception
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

#End Region

#End Region

#Region "Check if file is created by template-file copy mechanism"
    ''' <summary>
    ''' Tells whether a path is a CAD template, using two structures from the template transaction.
    ''' The first lists configuration option names; their values are fetched from the CAD session
    ''' and checked by the helper below. The second, TemplatesDefinedByDefault, holds template paths
    ''' directly. Folder parts starting with $ are expanded before comparing, and matches ignore
    ''' case. A missing definition gives False, and exceptions are rethrown.
    ''' </summary>
    Public Function originalIsAnyTemplateObject(origModelFullName As String) As Boolean
        Try
            logStart(10)

            Dim pXPlmDocHead As IXPlmDocument = New CXPlmDocument
            pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getCreoParametricTemplateFiles", Nothing)

            If pXPlmDocHead.ParameterList Is Nothing Then
                log(10, "Transaction getCreoParametricTemplateFiles is not available or incorrect")
                Return False
            End If
            ' Each field value names a configuration option, whose values the CAD session returns
            ' as a structure.
            Dim resultStructure As XPlmComDataTypes.IStructure = pXPlmDocHead.ParameterList.getStructure("TemplatesDefinedInConfigPro")
            If Not resultStructure Is Nothing AndAlso Not resultStructure.FieldCollection Is Nothing Then
                For Each pField As XPlmComDataTypes.IField In resultStructure.FieldCollection
                    Dim configOptionName As String = pField.StringValue
                    Dim templateStructure As XPlmComDataTypes.IStructure = New CStructure
                    templateStructure = xplmCAD.GetConfigOption(configOptionName)
                    If originalIsATemplateObject(origModelFullName, templateStructure) Then
                        log(10, "Template file " & origModelFullName & " is copied to vault. Don't perform Add Files.")
                        Return True
                    End If
                Next
            End If

            ' These fields hold the template paths themselves.
            resultStructure = pXPlmDocHead.ParameterList.getStructure("TemplatesDefinedByDefault")
            If Not resultStructure Is Nothing AndAlso Not resultStructure.FieldCollection Is Nothing Then
                For Each pField As XPlmComDataTypes.IField In resultStructure.FieldCollection
                    Dim templateFile As String = ResolveCreoParametricEnvironmentVariables(pField.StringValue)
                    If stringEqualsIgnoreCase(origModelFullName, templateFile) Then
                        log(10, "Template file " & origModelFullName & " is copied to vault. Don't perform Add Files.")
                        Return True
                    End If
                Next
            End If

            log(10, "No template file is copied to the vault. Add Files will be called.")

            Return False
        Catch ex As Exception
            Throw
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Compares the path with the values of one configuration option. The field collection's
    ''' ValueCount attribute drives a loop over fields Value0 up to Value plus the count, both ends
    ''' included, so ValueCount "2" checks Value0, Value1 and Value2. There is no Try here, so text
    ''' that Convert.ToInt32 rejects throws to the caller.
    ''' </summary>
    Private Function originalIsATemplateObject(origModelFullName As String, resultStructure As XPlmComDataTypes.IStructure) As Boolean
        originalIsATemplateObject = False
        If Not resultStructure Is Nothing AndAlso Not resultStructure.FieldCollection Is Nothing Then
            Dim resultFc As XPlmComDataTypes.IFieldCollection = resultStructure.FieldCollection
            Dim attriFc As XPlmComDataTypes.IFieldCollection = resultFc.Attributes
            If Not attriFc Is Nothing Then
                Dim valueCount As String = attriFc.getItemByName2("ValueCount")
                If Not String.IsNullOrEmpty(valueCount) Then
                    For index As Integer = 0 To Convert.ToInt32(valueCount)
                        Dim templateFile As String = ResolveCreoParametricEnvironmentVariables(resultFc.getItemByName2("Value" & index.ToString))
                        If stringEqualsIgnoreCase(templateFile, origModelFullName) Then
                            Return True
                        End If
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns $NAME folder parts into %NAME% and expands them with the process environment,
    ''' splitting only on backslashes. $ROOT\templates\a.prt becomes %ROOT%\templates\a.prt and then
    ''' the expanded path, while undefined variables stay as %NAME%. Empty parts are kept, so a
    ''' \\server\x path comes back unchanged. On any error the input is returned.
    ''' </summary>
    Private Function ResolveCreoParametricEnvironmentVariables(fieldValue As String) As String
        Try
            logStart(10)

            Dim folders() As String = fieldValue.Split("\"c)
            Dim envdiredFieldValue As String = String.Empty
            Dim firstDir As Boolean = True
            For Each folder As String In folders
                If folder.StartsWith("$") Then
                    folder = folder.Remove(0, 1)
                    If firstDir Then
                        envdiredFieldValue = "%" & folder & "%"
                        firstDir = False
                    Else
                        envdiredFieldValue = envdiredFieldValue & "\%" & folder & "%"
                    End If
                Else
                    If firstDir Then
                        envdiredFieldValue = folder
                        firstDir = False
                    Else
                        envdiredFieldValue = envdiredFieldValue & "\" & folder
                    End If
                End If
            Next

            Return System.Environment.ExpandEnvironmentVariables(envdiredFieldValue)

        Catch ex As Exception
            log(10, "Exception within ResolveCreoParametricEnvironmentVariables. Msg = " & ex.Message)
            Return fieldValue
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Asks the vault for one path's FileID through the bulk detail transactions, without the
    ''' on-disk filter or generic handling of getFileDetailsBulk. An empty FileID or "0" means the
    ''' file is not added. Every failure, including a missing definition or an exception, gives
    ''' False, whereas fileIsAlreadyAddedToVault below answers True on exceptions.
    ''' </summary>
    Public Function IsFileAlreadyAddedTOVault(destFile As String) As Boolean
        Try
            logStart(7)
            Dim resultDocColl As XPlmComDataTypes.IXPlmDocumentCollection = New CXPlmDocumentCollection

            Dim headDoc As XPlmComDataTypes.IXPlmDocument = New CXPlmDocument
            headDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetailsBulk", Nothing)

            If headDoc.ParameterList Is Nothing Then
                Return False
            End If

            Dim inputDoc As XPlmComDataTypes.IXPlmDocument = New CXPlmDocument
            inputDoc.ParameterList = New CParameterList
            inputDoc.ParameterList.FieldCollection = New CFieldCollection
            inputDoc.ParameterList.FieldCollection.AddField("ModelFullName", destFile)

            Dim childDoc As XPlmComDataTypes.IXPlmDocument = New CXPlmDocument
            childDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getFileDetailBulk", inputDoc)
            If childDoc.ParameterList Is Nothing Then
                Return False
            Else
                If headDoc.Children Is Nothing Then headDoc.Children = New CXPlmDocumentCollection
                headDoc.Children.Add(childDoc)
            End If

            Dim resultDoc As XPlmComDataTypes.IXPlmDocument

            resultDoc = xplmPLM.InvokeMethod(headDoc)
            headDoc = Nothing
            If resultDoc Is Nothing Then
                Return False
            End If
            If resultDoc.Children Is Nothing Then Return False
            Dim fileId As String = resultDoc.Children.Item(1).ParameterList.FieldCollection.getItemByName2("FileID")

            If String.IsNullOrEmpty(fileId) OrElse fileId.Equals("0") Then
                log(9, "File " & destFile & " is not added to vault yet")
                Return False
            Else
                log(9, "File " & destFile & " is already in the vault")
                Return True
            End If
        Catch ex As Exception
            log(7, "Exception in IsFileAlreadyAddedTOVault")
            Return False
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Builds a map from plain file name to its highest numbered version file. Only rows whose
    ''' meCmdType is "11" or "12" count, with the path taken from their mbsStrData2 field, and
    ''' non-version files are ignored. Rows a.prt.2, a.prt.5 and a.prt.3 give a.prt mapped to
    ''' a.prt.5. Keys compare case-sensitively, so A.PRT.1 and a.prt.2 stay separate entries.
    ''' Exceptions, such as a version number too large for Int32, are logged and rethrown.
    ''' </summary>
    Public Function fillSourceFileListWhileConsideringOnlyHighestVersionFile(fct As XPlmComDataTypes.IFieldCollectionTable) As Generic.Dictionary(Of String, String)
        Try
            logStart(7)
            Dim sourceFileList As New Generic.Dictionary(Of String, String)

            For Each pFC As XPlmComDataTypes.IFieldCollection In fct
                Dim cmdType As String = pFC.getItemByName2("meCmdType")
                If stringEqualsIgnoreCase("11", cmdType) Or stringEqualsIgnoreCase("12", cmdType) Then

                    Dim sourceFile As String = pFC.getItemByName2("mbsStrData2")

                    If IsCreoVersionFile(sourceFile) Then
                        Dim nonVersionFile As String = removeVersionExtension(sourceFile)
                        If sourceFileList.ContainsKey(nonVersionFile) Then
                            ' The stored entry's version is parsed again from its last extension.
                            ' A later row replaces it only when strictly higher, so among equal
                            ' versions the first row stays.
                            Dim version As Integer = Convert.ToInt32(IO.Path.GetExtension(sourceFileList.Item(nonVersionFile)).Replace(".", ""))
                            If Convert.ToInt32(IO.Path.GetExtension(sourceFile).Replace(".", "")) > version Then
                                sourceFileList.Item(nonVersionFile) = sourceFile
                            End If
                        Else
                            sourceFileList.Add(nonVersionFile, sourceFile)
                        End If
                    End If

                End If

            Next

            Return sourceFileList
        Catch
            log(7, "Exception in fillSourceFileListWhileConsideringOnlyHighestVersionFile")
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' True only when the row's path is a version file, its plain name is in the map, and the
    ''' stored highest version is a different file, ignoring case. With a.prt mapped to a.prt.5,
    ''' a.prt.3 is outdated and a.prt.5 is not; b.prt.1 is not in the map, so it is not outdated
    ''' either.
    ''' </summary>
    Public Function IsVersionFileOutdated(sourceFileList As Generic.Dictionary(Of String, String), pInputFieldColl As IFieldCollection) As Boolean
        Try
            logStart(7)
            Dim returnValue As Boolean = False
            Dim toAddFile As String = pInputFieldColl.getItemByName2("mbsStrData2")

            If IsCreoVersionFile(toAddFile) Then
                Dim nonVersionFileOfToBeAddedFile As String = removeVersionExtension(toAddFile)
                If sourceFileList.ContainsKey(nonVersionFileOfToBeAddedFile) Then
                    Dim highestVersionFile As String = sourceFileList.Item(nonVersionFileOfToBeAddedFile)
                    If Not stringEqualsIgnoreCase(toAddFile, highestVersionFile) Then
                        returnValue = True
                    End If
                End If
            End If

            Return returnValue
        Catch
            log(7, "Exception in IsVersionFileOutdated")
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Looks for a row whose mbsStrData2 equals the plain name, ignoring case. A missing table
    ''' gives False.
    ''' </summary>
    Public Function nonVersionedFileIsSelectedToo(destFileWithoutVersionExtension As String, allselectedFiles As XPlmComDataTypes.IFieldCollectionTable) As Boolean
        Try
            logStart(7)

            If allselectedFiles Is Nothing Then
                Return False
            End If
            For Each pFC As XPlmComDataTypes.IFieldCollection In allselectedFiles
                If stringEqualsIgnoreCase(pFC.getItemByName2("mbsStrData2"), destFileWithoutVersionExtension) Then
                    log(7, "non-Versioned File Is Selected Too")
                    Return True
                End If
            Next
            Return False
        Catch
            log(7, "Exception in nonVersionedFileIsSelectedToo")
            Throw
        Finally
            logEnd(7)
        End Try
    End Function

    ''' <summary>
    ''' Compares the extension with its dot, ignoring case; only .prt, .asm, .frm and .lay qualify.
    ''' A version file such as bolt.prt.3 has extension .3 and does not qualify.
    ''' </summary>
    Public Function isCreoParametricDataFileUsableAsReference(originalFile As String) As Boolean
        isCreoParametricDataFileUsableAsReference = False
        If Not String.IsNullOrEmpty(originalFile) Then
            Dim strThisExt As String = System.IO.Path.GetExtension(originalFile)
            If Not String.IsNullOrEmpty(strThisExt) Then
                If stringEqualsIgnoreCase(strThisExt, ".PRT") Then
                    Return True
                ElseIf stringEqualsIgnoreCase(strThisExt, ".ASM") Then
                    Return True
                ElseIf stringEqualsIgnoreCase(strThisExt, ".FRM") Then
                    Return True
                ElseIf stringEqualsIgnoreCase(strThisExt, ".LAY") Then
                    Return True
                End If
            End If
        End If
    End Function

#End Region

#Region ""

    ''' <summary>
    ''' Takes the extension without its dot, so passing ".prt" gives False. These eight types are
    ''' the ones the version-file checks accept as the second-to-last part.
    ''' </summary>
    Public Function isCreoParametricDataFileExtension(extension As String) As Boolean
        isCreoParametricDataFileExtension = False
        If Not String.IsNullOrEmpty(extension) Then
            If stringEqualsIgnoreCase(extension, "PRT") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "ASM") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "DRW") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "SEC") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "FRM") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "REP") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "LAY") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "MRK") Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Extension without dot; only PRT and ASM, in any case.
    ''' </summary>
    Public Function supportsConfiguration(extension As String) As Boolean
        supportsConfiguration = False
        If Not String.IsNullOrEmpty(extension) Then
            If stringEqualsIgnoreCase(extension, "PRT") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "ASM") Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Extension without dot; only DRW, MRK and REP, in any case.
    ''' </summary>
    Public Function supportsViewOnlyLoad(extension As String) As Boolean
        supportsViewOnlyLoad = False
        If Not String.IsNullOrEmpty(extension) Then
            If stringEqualsIgnoreCase(extension, "DRW") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "MRK") Then
                Return True
            ElseIf stringEqualsIgnoreCase(extension, "REP") Then
                Return True
            End If
        End If
    End Function
#End Region

#Region "TraverseModel functions"

    ''' <summary>
    ''' Various TraverseModel functions
    ''' </summary>
    ''' <param name="mfn"></param>
    ''' <param name="traverseMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DoTraverseModel(mfn As String, traverseMode As MGlobal.TraverseMode) As XPlmComDataTypes.IXPlmDocument
        ' Runs a CAD model traversal with options chosen by mode. Full adds ASMFILTER,
        ' GetMemberPerLevel and AddMissingFileAsPhantomDocument. ConfigurationSpecific adds
        ' ASMFILTER, GetMemberPerLevel and Level 2, and ForViewing adds ASMFILTER only. Every mode
        ' except StandardComponentsFalse also sets Components; that mode leaves it at the options
        ' object's default. A configuration property can add format analysis, and the
        ' custom-properties filter is applied last.
        Dim strData As XPlmComDataTypes.CTraverseOptions

        strData = New XPlmComDataTypes.CTraverseOptions
        strData.Filter = New XPlmComDataTypes.CFieldCollection

        If traverseMode = MGlobal.TraverseMode.Full _
            Or traverseMode = MGlobal.TraverseMode.ConfigurationSpecific _
            Or traverseMode = MGlobal.TraverseMode.ForViewing Then
            strData.Filter.AddField("ASMFILTER", "AsmCompSemiFull")
        End If

        If traverseMode = MGlobal.TraverseMode.Full _
            Or traverseMode = MGlobal.TraverseMode.ConfigurationSpecific Then
            strData.Filter.AddField("GetMemberPerLevel", "true")
        End If

        If traverseMode = MGlobal.TraverseMode.Full Then
            strData.Filter.AddField("AddMissingFileAsPhantomDocument", "true")
        End If

        If traverseMode = MGlobal.TraverseMode.ConfigurationSpecific Then
            strData.Filter.AddField("Level", "2")
        End If

        If Not traverseMode = MGlobal.TraverseMode.StandardComponentsFalse Then
            strData.Components = True
        End If

        ' The property is read on every call, not taken from the values cached at init.
        If GetBoolFromStringVal(xplmUtilities.GetProperty("ConsiderFormatsBelowDrawings")) Then
            strData.Filter.AddField("AnalyzeModelType.Format", "true")
        End If

        ' A failure here goes to errorhandler, and the traversal still runs without the custom
        ' filter.
        PrepareCustomPropertiesTraverseFilter(strData)

        'Call Traverse Model

        Return xplmCAD.TraverseModel(mfn, strData)
    End Function

    ''' <summary>
    ''' Post-processes a traversal tree in place, depth first. Each node can get a ModelDoCaching
    ''' field, and members are renamed to their generic's path and name. Children that are the
    ''' generic of a member parent are removed, and the other children are processed recursively.
    ''' Finally, when repairQuantity is set, ModelQuantity on the direct children is recounted per
    ''' ModelFullName.
    ''' </summary>
    Public Sub adaptTraverseModelResult(iDoc As XPlmComDataTypes.IXPlmDocument, strDoCacheValue As String, Optional repairQuantity As Boolean = True)
        If Not iDoc Is Nothing AndAlso
           Not iDoc.ParameterList Is Nothing AndAlso
           Not iDoc.ParameterList.FieldCollection Is Nothing Then

            ' Nothing adds no field, while an empty string still adds one.
            If Not strDoCacheValue Is Nothing Then iDoc.ParameterList.FieldCollection.AddField("ModelDoCaching", strDoCacheValue)

            'Adapt ModelFullName
            adaptModelFullNameForVariants(iDoc)

            'Remove GENERIC if Configuration itself
            Dim deletedItems As New List(Of Integer)
            If Not iDoc.Children Is Nothing Then
                For coord As Integer = 1 To iDoc.Children.Count
                    ' Generic children are only noted here and removed after the loop, so the
                    ' loop's indices stay valid.
                    If IsGenericOf(iDoc, iDoc.Children(coord)) Then
                        deletedItems.Add(coord)
                    Else
                        'Recursion
                        adaptTraverseModelResult(iDoc.Children(coord), strDoCacheValue, repairQuantity)
                    End If
                Next
                ' Removal runs from the highest index down, so the stored 1-based indices stay
                ' valid. Removing 4 and then 2 from five children hits the right nodes, while
                ' removing 2 first would move the old 4 to position 3.
                If deletedItems.Count > 0 Then
                    For i As Integer = deletedItems.Count - 1 To 0 Step -1
                        iDoc.Children.Remove(deletedItems.Item(i))
                    Next
                End If
            End If

            'at last!
            If repairQuantity AndAlso
               Not iDoc.Children Is Nothing AndAlso
               iDoc.Children.Count > 0 Then
                ' Counting skips children whose ModelConfig starts with the fixed prefix tested
                ' here, and those marked suppressed or excluded from the BOM with "1". The
                ' recursion above already renamed members, so two members of one generic are
                ' counted under the generic's name. Example: children A, A, B suppressed and B
                ' give both A a quantity of 2 and both B a quantity of 1. The suppressed B is
                ' updated too, because every child whose name was counted gets the total. Names
                ' compare case-sensitively.
                Dim counter As New Generic.Dictionary(Of String, Integer)
                For Each ixplmDoc As IXPlmDocument In iDoc.Children
                    Dim modelConfig As String = ixplmDoc.ParameterList.FieldCollection.getItemByName2("ModelConfig")
                    If String.IsNullOrEmpty(modelConfig) OrElse Not modelConfig.StartsWith("PROE-EXT-", True, Nothing) Then
                        Dim modelIsSuppressed As String = ixplmDoc.ParameterList.FieldCollection.getItemByName2("ModelIsSuppressed")
                        If String.IsNullOrEmpty(modelIsSuppressed) OrElse Not modelIsSuppressed.Equals("1") Then
                            Dim modelExcludeFromBom As String = ixplmDoc.ParameterList.FieldCollection.getItemByName2("ModelExcludeFromBom")
                            If String.IsNullOrEmpty(modelExcludeFromBom) OrElse Not modelExcludeFromBom.Equals("1") Then
                                Dim mfn As String = ixplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                                If counter.ContainsKey(mfn) Then
                                    Dim tmp As Integer = counter(mfn)
                                    counter(mfn) = tmp + 1
                                Else
                                    counter.Add(mfn, 1)
                                End If
                            End If
                        End If
                    End If
                Next
                For Each ixplmDoc As IXPlmDocument In iDoc.Children
                    Dim mfn As String = ixplmDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                    If counter.ContainsKey(mfn) Then
                        ixplmDoc.ParameterList.FieldCollection.getItemByName("ModelQuantity").Value = counter(mfn).ToString
                    End If
                Next

            End If

        End If
    End Sub

    ''' <summary>
    ''' Marks a request child as generic. When the source document has no ModelMemberName but a
    ''' non-empty Member structure, the child's Configuration field is set to "generic", and added
    ''' if missing. Documents with a member name, or without members, are left alone.
    ''' </summary>
    Public Sub adaptModelGenericInformation(adoc As IXPlmDocument, aChild As IXPlmDocument)
        logStart(10)
        Dim memberName As String = adoc.ParameterList.FieldCollection.getItemByName2("ModelMemberName")
        Dim sc As XPlmComDataTypes.IStructureCollection = adoc.ParameterList.StructureCollection
        If String.IsNullOrEmpty(memberName) AndAlso Not sc Is Nothing Then
            Dim structMem As XPlmComDataTypes.IStructure = sc.getItemByName("Member")
            If Not structMem Is Nothing AndAlso Not structMem.FieldCollection Is Nothing AndAlso structMem.FieldCollection.Count > 0 Then
                Dim fieldConfig As XPlmComDataTypes.IField = aChild.ParameterList.FieldCollection.getItemByName("Configuration")
                If fieldConfig Is Nothing Then
                    aChild.ParameterList.FieldCollection.AddField("Configuration", "generic")
                Else
                    fieldConfig.Value = "generic"
                End If
                log(10, "Set Configuration field to generic")
            End If
        End If
        logEnd(10)
    End Sub

    ''' <summary>
    ''' Rewrites a member document to its generic. ModelFullName takes the generic's full path, and
    ''' ModelName takes the name the utilities derive from that path; the original path is lost.
    ''' Nothing changes when no generic path can be found, and the ModelName field must exist when
    ''' one is found.
    ''' </summary>
    Public Sub adaptModelFullNameForVariants(aDoc As IXPlmDocument)
        logStart(10)
        If Not aDoc Is Nothing AndAlso
           Not aDoc.ParameterList Is Nothing AndAlso
           Not aDoc.ParameterList.FieldCollection Is Nothing Then
            Dim fdMfn As IField = aDoc.ParameterList.FieldCollection.getItemByName("ModelFullName")
            Dim genericFullName As String = inquireModelFullNameOfGeneric(aDoc)
            If Not String.IsNullOrEmpty(genericFullName) Then
                fdMfn.Value = genericFullName
                log(10, "Set ModelFullName to " & fdMfn.StringValue)
                Dim fdMn As IField = aDoc.ParameterList.FieldCollection.getItemByName("ModelName")
                Dim genericName As String = inquireModelNameOfGeneric(genericFullName)
                If Not String.IsNullOrEmpty(genericName) Then
                    fdMn.Value = genericName
                    log(10, "Set ModelName to " & fdMn.StringValue)
                End If
            End If
        End If
        logEnd(10)
    End Sub

    ''' <summary>
    ''' Finds the generic's full path in two steps. A member (ModelMember true) with
    ''' ModelGenericFullName set returns that value. Otherwise, for members and non-members alike,
    ''' ModelPath, ModelGenericName, a dot and ModelType2 are joined when all three are set. C:\w\
    ''' with bolt and prt gives C:\w\bolt.prt, so ModelPath must end with a separator. Anything else
    ''' gives an empty string, also after errorhandler.
    ''' </summary>
    Public Function inquireModelFullNameOfGeneric(aDoc As IXPlmDocument) As String
        Try
            logStart(10)
            If aDoc Is Nothing Then Return ""
            Dim genericFullName As String = ""
            ' Only "1" or "true" mark a member, as decided by GetBoolFromStringVal.
            If GetBoolFromStringVal(aDoc.ParameterList.FieldCollection.getItemByName2("ModelMember")) Then
                genericFullName = aDoc.ParameterList.FieldCollection.getItemByName2("ModelGenericFullName")
                If Not String.IsNullOrEmpty(genericFullName) Then
                    Return genericFullName
                End If
            End If
            Dim genericName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelGenericName")
            If Not String.IsNullOrEmpty(genericName) Then
                Dim genericPath As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelPath")
                Dim genericType As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelType2")
                If Not String.IsNullOrEmpty(genericPath) AndAlso Not String.IsNullOrEmpty(genericType) Then
                    Return (genericPath & genericName & "." & genericType)
                End If
            End If
            Return ""
        Catch ex As Exception
            errorhandler(exception:=ex)
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' An empty input gives an empty string. Otherwise the name comes from the utilities' path
    ''' helper, and errors give an empty string after errorhandler.
    ''' </summary>
    Public Function inquireModelNameOfGeneric(mfn As String) As String
        Try
            logStart(10)
            If String.IsNullOrEmpty(mfn) Then Return ""
            Return xplmUtilities.GetNameByPath(mfn)
        Catch ex As Exception
            errorhandler(exception:=ex)
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

#End Region

#Region "Illustration differences REP file"

    ''' <summary>
    ''' Fills the two session names from host name, user and vault folder. Only names that are still
    ''' empty are computed, so repeated calls keep the first value until disconnect blanks them.
    ''' Without a vault folder, only CurrentSessionName is cleared. Errors are logged and swallowed.
    ''' </summary>
    Private Sub setCurrentSessionName()
        Try
            logStart(10)
            If String.IsNullOrEmpty(LocalVaultDir) Then
                log(10, "Local Vault Dir is not set")
                CurrentSessionName = String.Empty
            Else
                If String.IsNullOrEmpty(CurrentSessionName) Then
                    ' Dns.GetHostName supplies the local machine name that goes into the session
                    ' name.
                    CurrentSessionName = buildSessionName(Dns.GetHostName(), CurrentUser, LocalVaultDir)
                    log(10, "Current session name is set to " & CurrentSessionName)
                End If
                If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then
                    CurrentSessionNameWithFullName = buildSessionName(Dns.GetHostName(), CurrentUserFullName, LocalVaultDir)
                    log(10, "Current session name (with full name) is set to " & CurrentSessionNameWithFullName)
                End If
            End If
        Catch
            log(10, "Exception in setCurrentSessionName")
        Finally
            logEnd(10)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the session name on first use.
    ''' </summary>
    Public Function getCurrentSessionName() As String
        Try
            logStart(10)
            If String.IsNullOrEmpty(CurrentSessionName) Then setCurrentSessionName()
            log(10, "Current Session name is " & CurrentSessionName)
            Return CurrentSessionName
        Catch
            log(10, "Exception in getCurrentSessionName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Same as above, for the variant that uses the user's full name.
    ''' </summary>
    Public Function getCurrentSessionNameWithFullName() As String
        Try
            logStart(10)
            If String.IsNullOrEmpty(CurrentSessionNameWithFullName) Then setCurrentSessionName()
            log(10, "Current Session name (with full name) is " & CurrentSessionNameWithFullName)
            Return CurrentSessionNameWithFullName
        Catch
            log(10, "Exception in getCurrentSessionNameWithFullName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Joins machine, user and folder between pipes in lower case, after dropping one trailing
    ''' backslash; WS01, user1 and C:\Vault\ give |ws01|user1|c:\vault|. A Nothing folder makes
    ''' EndsWith throw, which gives an empty string. The log entry shows the value before
    ''' lower-casing.
    ''' </summary>
    Public Function buildSessionName(machine As String, user As String, dir As String) As String
        Try
            logStart(10)
            If dir.EndsWith("\") Then
                dir = dir.Remove(dir.Length - 1)
            End If
            Dim sessionName As String = "|" & machine & "|" & user & "|" & dir & "|"
            log(10, "Session Name is " & sessionName)
            Return sessionName.ToLower()
        Catch
            log(10, "Exception in buildSessionName")
            Return ""
        Finally
            logEnd(10)
        End Try
    End Function

#End Region

#Region "Set working local working directory when starting CAD"

    ''' <summary>
    ''' Sets the CAD working directory from the xPlmWork environment variable with all double quotes
    ''' stripped, so a quoted path works. An unset variable changes nothing. There is no Try, so
    ''' connector errors reach the caller.
    ''' </summary>
    Public Sub setWorkingDirectoryOnStartup()
        logStart(g_LogLevel_BugTracing)
        Dim strTmp As String = Environment.GetEnvironmentVariable("xPlmWork")
        If (Not String.IsNullOrEmpty(strTmp)) Then
            strTmp = strTmp.Replace("""", "")
            xplmCAD.SetWorkingDirectory(strTmp)
            log(g_LogLevel_BugTracing, String.Format("Set working directory to {0}", strTmp))
        End If
        logEnd(g_LogLevel_BugTracing)
    End Sub


    ''' <summary>
    ''' Lets the user pick a folder through the browseFolder transaction and returns its TargetPath
    ''' field. Nothing is returned when the definition yields nothing, when the result carries no
    ''' fields, or when anything throws, since errors are swallowed.
    ''' </summary>
    Public Function browseForPath() As String
        browseForPath = Nothing
        Try
            logStart(g_LogLevel_BugTracing)
            Dim pResultDoc As IXPlmDocument
            Dim pDoc As IXPlmDocument = New CXPlmDocument()
            pDoc.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "browseFolder", Nothing)
            If pDoc.ParameterList Is Nothing Then
                Return Nothing
            End If

            pResultDoc = xplmPLM.InvokeMethod(pDoc)
            If Not pResultDoc Is Nothing AndAlso Not pResultDoc.ParameterList Is Nothing AndAlso Not pResultDoc.ParameterList.FieldCollection Is Nothing Then
                Return pResultDoc.ParameterList.FieldCollection.getItemByName2("TargetPath")
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function
#End Region

#Region "VaultView Operations"
    ''' <summary>
    ''' Returns the vault views, fetched once and kept in CurrentVaultViews until releaseApplication
    ''' clears them. A Nothing result leaves the cache empty, so the next call asks again. Errors
    ''' are swallowed and give Nothing.
    ''' </summary>
    Public Function getVaultViews() As IXPlmDocument
        getVaultViews = Nothing
        Try
            logStart(g_LogLevel_BugTracing)
            If CurrentVaultViews Is Nothing Then
                Dim pXPlmDocHead As IXPlmDocument = New CXPlmDocument
                pXPlmDocHead.ParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "getVaultViews", Nothing)
                CurrentVaultViews = xplmPLM.InvokeMethod(pXPlmDocHead)
            End If

            Return CurrentVaultViews
        Catch ex As Exception

        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Function
    ''' <summary>
    ''' Returns the document for a path only if the file is stored in a vault. The document is
    ''' fetched with the custom-properties filter and members are renamed to their generic. The
    ''' renamed path must start with a vault view root and exist on disk. The returned document
    ''' carries the generic's path, while the caller's string is not changed.
    ''' </summary>
    Public Function getActiveDocumentIfFileIsStoredInVault(modelFullName As String) As IXPlmDocument
        If String.IsNullOrEmpty(modelFullName) Then
            Return Nothing
        Else
            Dim activeDoc As IXPlmDocument
            Dim traverseOptions As XPlmComDataTypes.CTraverseOptions = New XPlmComDataTypes.CTraverseOptions
            PrepareCustomPropertiesTraverseFilter(traverseOptions)
            activeDoc = xplmCAD.GetDocument(modelFullName, traverseOptions)
            If activeDoc Is Nothing OrElse activeDoc.ParameterList Is Nothing OrElse activeDoc.ParameterList.FieldCollection Is Nothing Then
                Return Nothing
            Else
                adaptModelFullNameForVariants(activeDoc)
                modelFullName = activeDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
                ' The test uses the path after renaming, so a member is judged by where its
                ' generic lives.
                If doesFileBelongToAnyVault(modelFullName) = False Then
                    Return Nothing
                ElseIf Not IO.File.Exists(modelFullName) Then
                    Return Nothing
                Else
                    Return activeDoc
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' The field names of the Result structure are taken as vault root paths, and a path belongs to
    ''' a vault when it starts with one of them, ignoring case; C:\Vaults\Eng matches
    ''' c:\vaults\eng\p\bolt.prt. Without vault views or results, the answer is False.
    ''' </summary>
    Public Function doesFileBelongToAnyVault(modelFullName As String) As Boolean
        logStart(10)
        Dim vaultViews As IXPlmDocument = getVaultViews()
        If vaultViews Is Nothing Then
            log(10, "No Vault Views found")
            logEnd(10)
            Return False
        Else
            Dim result As IStructure = vaultViews.ParameterList.getStructure("Result")
            If result Is Nothing OrElse result.FieldCollection.Count < 1 Then
                Return False
            Else
                For Each field As IField In result.FieldCollection
                    Dim vaultPath As String = field.Name
                    If modelFullName.StartsWith(vaultPath, True, Nothing) Then
                        log(10, "File belongs to " & vaultPath)
                        logEnd(10)
                        Return True
                    End If
                Next


                Return False
            End If
        End If

    End Function
#End Region

#Region "Functions for ""Replace selected Action"""

    'Detect the files and decide merge situation during Replace
    '1. get creoParametricTemporaryFiles from XtmInput.XML by Transaction creoParametricTemporaryFiles_Transaction_Cmd_PDMP_ADD_FILE_xPLM
    '2. find files in the temp directories. find file with matched extension and versions.
    '3. if file is found, if not Temp File and Not Loaded In Session and Exist in Cache / Local Disk, perform Add File
    Public Function FindFileInVault(vaultOfOrigFile As String, destModelName As String, origModelFullName As String) As String
        ' Depth-first search below a vault root for a newly copied file. Each folder is searched
        ' with destModelName as the pattern, so wildcard characters in it act as wildcards. The
        ' first match that the vault does not know yet and that was created within the threshold
        ' hours is returned. Folders that cannot be read are skipped, and Nothing means no match.
        Try
            logStart(9)

            Dim directoryStack As New Generic.Stack(Of String)
            directoryStack.Push(vaultOfOrigFile)

            While directoryStack.Count > 0
                Dim actualDir As String = directoryStack.Pop
                Try
                    log(10, "Search for copied file in directory " & actualDir)

                    Dim copiedFiles() As String = IO.Directory.GetFiles(actualDir, destModelName)
                    'Add temp files to the stack
                    If copiedFiles.Count > 0 Then
                        For Each copiedFile As String In copiedFiles
                            ' Candidates already in the vault, or older than the threshold, are
                            ' passed over and the search goes on.
                            If Not fileIsAlreadyAddedToVault(copiedFile) AndAlso fileIsCreatedRecently(copiedFile) Then
                                log(9, "Copied file found in vault: " & copiedFile)
                                Return copiedFile
                            End If
                        Next
                    End If

                    ' The stack makes the search last-in first-out, so subfolders pushed later are
                    ' searched first.
                    Dim subdirectories() As String = IO.Directory.GetDirectories(actualDir)
                    For Each subdirectory As String In subdirectories
                        directoryStack.Push(subdirectory)
                    Next
                Catch ex1 As Exception
                    'InAccessibleDirectories do exist and should not avoid searching
                End Try
            End While

            log(9, "Copied file not found in vault " & vaultOfOrigFile)
            Return Nothing
        Catch
            log(9, "Exception in FindFileInVault.")
            Return Nothing
        Finally
            logEnd(9)
        End Try
    End Function

    ''' <summary>
    ''' Runs getFileDetailsBulk for one path and answers by FileID: a non-empty value means known. A
    ''' file missing on disk is not sent, and a FileID of "0" is blanked, so both read as not added.
    ''' An exception here answers True, which makes FindFileInVault skip the candidate.
    ''' getFileDetailsBulk reports its own errors through errorhandler.
    ''' </summary>
    Public Function fileIsAlreadyAddedToVault(thisFile As String) As Boolean
        fileIsAlreadyAddedToVault = False
        Try
            logStart(9)

            Dim docColl As XPlmComDataTypes.IXPlmDocumentCollection = New CXPlmDocumentCollection
            Dim doc As XPlmComDataTypes.IXPlmDocument = New CXPlmDocument
            Dim pList As XPlmComDataTypes.IParameterList = New CParameterList
            Dim fColl As XPlmComDataTypes.IFieldCollection = New CFieldCollection

            fColl.AddField("ModelFullName", thisFile)
            pList.FieldCollection = fColl
            doc.ParameterList = pList
            docColl.Add(doc)

            getFileDetailsBulk(docColl)

            ' getFileDetailsBulk writes FileID in place into Item(1), the only document.
            If String.IsNullOrEmpty(docColl.Item(1).ParameterList.FieldCollection.getItemByName2("FileID")) Then
                Return False
            End If

            Return True
        Catch
            log(9, "Exception when checking if file is already added to vault.")
            Return True
        Finally
            logEnd(9)
        End Try
    End Function

    ''' <summary>
    ''' Recent means less than one day old and fewer whole hours than
    ''' ThresholdCheckForNewlyAddedFiles. With a threshold of 3, an age of 2 h 50 min gives Hours 2
    ''' and True, while 3 h 10 min gives 3 and False. A threshold of 24 or more accepts anything
    ''' under a day. Local creation time is used, and an exception answers True.
    ''' </summary>
    Public Function fileIsCreatedRecently(foundFile As String) As Boolean
        Try
            logStart(10)

            Dim filecreationtime As DateTime = System.IO.File.GetCreationTime(foundFile)
            Dim currentTime As DateTime = DateTime.Now
            ' Hours is only the hours part of the difference (0 to 23), hence the separate Days
            ' check.
            Dim ts As TimeSpan = currentTime.Subtract(filecreationtime)
            'Used to prove hour limit Time difference can only be up to 24h
            If ts.Days = 0 AndAlso ts.Hours < ThresholdCheckForNewlyAddedFiles Then
                Return True
            End If
        Catch
            log(10, "Exception when checking if file is created recently.")
            Return True
        Finally
            logEnd(10)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A child is the generic of its parent when the parent is a member, the child is a factory
    ''' whose ModelType contains CATALOG (case-sensitive), and the child's ModelName2 equals the
    ''' parent's ModelGenericName, ignoring case.
    ''' </summary>
    Public Function IsGenericOf(iDoc As IXPlmDocument, child As IXPlmDocument) As Boolean
        If GetBoolFromStringVal(iDoc.ParameterList.FieldCollection.getItemByName2("ModelMember")) AndAlso
           GetBoolFromStringVal(child.ParameterList.FieldCollection.getItemByName2("ModelFactory")) AndAlso
           child.ParameterList.FieldCollection.getItemByName2("ModelType").Contains("CATALOG") Then
            Dim genericName = iDoc.ParameterList.FieldCollection.getItemByName2("ModelGenericName")
            If stringEqualsIgnoreCase(child.ParameterList.FieldCollection.getItemByName2("ModelName2"), genericName) Then
                Return True
            End If
        End If
        Return False
    End Function

#End Region

#Region "Multi Sessions Operations"

    'Detect opened multiple times in session
    Public Function objectIsOpenedMulitpleTimesInSession(aDoc As IXPlmDocument) As Boolean
        ' Counts how many open models contain the document's path anywhere in their traversal
        ' tree. Open models that are members of the same generic as the document are skipped. The
        ' second hit returns True, for example when two open assemblies both use bolt.prt. Each
        ' open model is traversed once, and all errors are swallowed, giving False.
        Try
            objectIsOpenedMulitpleTimesInSession = False
            logStart(10)

            Dim fullfilename As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
            Dim modelGenericName As String = aDoc.ParameterList.FieldCollection.getItemByName2("ModelGenericName")

            Dim openDocuments As XPlmComDataTypes.IFieldCollection = xplmCAD.GetOpenDocuments("")
            ' With only one open document the count cannot reach two, so the search is skipped.
            If Not openDocuments Is Nothing AndAlso openDocuments.Count > 1 Then
                log(10, "Number of open documents: " & openDocuments.Count.ToString)
                Dim iCount As Integer = 0
                For Each myDoc As XPlmComDataTypes.CField In openDocuments
                    If Not myDoc Is Nothing Then
                        Dim openModelFullName = myDoc.StringValue
                        If Not String.IsNullOrEmpty(openModelFullName) Then
                            Dim openDoc As XPlmComDataTypes.IXPlmDocument = DoTraverseModel(openModelFullName, MGlobal.TraverseMode.StandardComponentsFalse)

                            'The active document can be of type generic, if a member of this generic is active
                            If Not GetBoolFromStringVal(openDoc.ParameterList.FieldCollection.getItemByName2("ModelMember")) OrElse _
                               Not stringEqualsIgnoreCase(openDoc.ParameterList.FieldCollection.getItemByName2("ModelGenericName"), modelGenericName) Then

                                If modelFullNameInXplmDocument(fullfilename, openDoc) Then
                                    iCount = iCount + 1

                                    If iCount > 1 Then
                                        log(10, "Object is opened multiple times in session")
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            logEnd(10)
        End Try
    End Function

    ''' <summary>
    ''' Erases the first open document whose path equals the given one, ignoring case, with EraseAll
    ''' set. It then always asks the CAD session to erase non-displayed objects. All errors are only
    ''' logged.
    ''' </summary>
    Public Sub deleteThisObject(mfn As String)
        Try
            logStart(10)
            Dim myColl As XPlmComDataTypes.IFieldCollection = xplmCAD.GetOpenDocuments("")
            If Not myColl Is Nothing AndAlso myColl.Count > 0 Then
                Dim fieldcollEraseAll As XPlmComDataTypes.CFieldCollection = New XPlmComDataTypes.CFieldCollection
                fieldcollEraseAll.AddField("EraseAll", "1")

                For Each myDoc As XPlmComDataTypes.CField In myColl
                    Dim modelFullname As String = myDoc.StringValue

                    ' Exit For stops after the first successful erase; after a failed erase, the
                    ' loop goes on to the next match.
                    If stringEqualsIgnoreCase(mfn, modelFullname) Then
                        log(10, "Erase " & modelFullname & " from Creo Parametric")
                        Try
                            xplmCAD.Erase(modelFullname, fieldcollEraseAll)
                            Exit For
                        Catch ex As Exception
                            log(10, "Erasing failed with Exception " & ex.ToString)
                        End Try
                    End If
                Next
            End If

            log(10, "Call: Erase Not Displayed")
            ' Runs even when no open document matched.
            xplmCAD.EraseNotDisplayed()
            log(10, "Erase Not Displayed ready")
        Catch myEx As Exception
            log(3, myEx.ToString)
        Finally
            logEnd(10)
        End Try
    End Sub

    ''' <summary>
    ''' Erases every open document in turn. A failed erase is logged and the loop continues, and
    ''' non-displayed objects are erased at the end.
    ''' </summary>
    Public Sub deleteAllCadData()
        Try
            logStart(10)
            Dim myColl As XPlmComDataTypes.IFieldCollection = xplmCAD.GetOpenDocuments("")
            If Not myColl Is Nothing AndAlso myColl.Count > 0 Then
                Dim fieldcollEraseAll As XPlmComDataTypes.CFieldCollection = New XPlmComDataTypes.CFieldCollection
                fieldcollEraseAll.AddField("EraseAll", "1")

                For Each myDoc As XPlmComDataTypes.CField In myColl
                    Dim modelFullname As String = myDoc.StringValue

                    log(10, "Erase " & modelFullname & " from Creo Parametric")
                    Try
                        xplmCAD.Erase(modelFullname, fieldcollEraseAll)
                    Catch ex As Exception
                        log(10, "Erasing failed with Exception " & ex.ToString)
                    End Try

                Next
            End If

            log(10, "Call: Erase Not Displayed")
            xplmCAD.EraseNotDisplayed()
            log(10, "Erase Not Displayed ready")
        Catch myEx As Exception
            log(3, myEx.ToString)
        Finally
            logEnd(10)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search for a path, ignoring case, through a document and all its descendants. A
    ''' document without a parameter list throws to the caller.
    ''' </summary>
    Public Function modelFullNameInXplmDocument(modelFullName As String, doc As XPlmComDataTypes.IXPlmDocument) As Boolean
        modelFullNameInXplmDocument = False
        logStart(10)

        Dim mfn As String = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName")

        If stringEqualsIgnoreCase(modelFullName, mfn) Then
            log(10, "modelFullName is in XPlmDocument")
            logEnd(10)
            Return True
        Else
            If Not doc.Children Is Nothing Then
                For Each childDoc As IXPlmDocument In doc.Children
                    If modelFullNameInXplmDocument(modelFullName, childDoc) Then
                        log(10, "modelFullName is in XPlmDocument")
                        logEnd(10)
                        Return True
                    End If
                Next
            End If

            logEnd(10)
        End If
    End Function

    ''' <summary>
    ''' Ordinal and case-insensitive: two Nothing values count as equal, but Nothing and an empty
    ''' string do not.
    ''' </summary>
    Public Function stringEqualsIgnoreCase(s1 As String, s2 As String) As Boolean
        Return String.Compare(s1, s2, System.StringComparison.OrdinalIgnoreCase) = 0
    End Function

#End Region

#Region "Special functions for Menu Check-In xPLM transaction"
    ''' <summary>
    ''' Shows vault information for the selected or active model in the CAD internal browser. The
    ''' model must be stored in a vault and known to it; otherwise an info box or nothing is shown,
    ''' and the CAD window is reactivated. An HTML table is built: one field per row for a single
    ''' model, or, when recursive, one row per tree node under a header of field names. The table
    ''' replaces {INFO_TABLE} in the template, the result is written to the temp folder under the
    ''' template's file name, and the browser opens it. The caption turns orange or red for modified
    ''' or outdated files.
    ''' </summary>
    Public Sub ShowInfoInInternalBrowser(recursive As Boolean)
        Try
            logStart(g_LogLevel_BugTracing)
            Dim mfn As String = String.Empty
            ' Read first, so a missing property throws and ends in errorhandler before any vault
            ' work.
            Dim infoPanelTemplate As String = GetXPlmProperty("CreoParametricPDMPPathToInfoTemplate")

            Dim pXplmDocColl As XPlmComDataTypes.IXPlmDocumentCollection = xplmCAD.GetSelectedComponents()
            If pXplmDocColl Is Nothing OrElse pXplmDocColl.Count < 1 Then
                mfn = xplmCAD.GetActiveDocument()
            Else
                mfn = pXplmDocColl(1).ParameterList.FieldCollection.getItemByName2("ModelFullName")
            End If

            Dim activeDoc As IXPlmDocument = getActiveDocumentIfFileIsStoredInVault(mfn)
            If activeDoc Is Nothing Then
                log(g_LogLevel_Production, "No active document or file not stored in SOLIDWORKS PDMP.")
                ActivateCreoParametricWindow(mfn)
                Exit Sub
            End If

            If connect(activeDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")) = False Then Exit Sub
            Dim documentList As New CXPlmDocumentCollection
            documentList.Add(activeDoc)

            ' The details supply the FileID for the check below, and the local versions decide the
            ' caption colour.
            getFileDetailsBulk(documentList)
            getLocalVersions(documentList)

            If isPlmUnknown(activeDoc) Then
                ShowMessageBox(String.Format(GetResourceText("0040", "PDMP"), mfn), "", MessageBoxButtons.OK, MessageBoxIcon.Information, DialogResult.OK)
                ActivateCreoParametricWindow(mfn)
                Exit Sub
            End If

            Dim data As New Text.StringBuilder
            data.AppendLine("<table>")
            ' objectIsLatest needs the version fields that getLocalVersions just filled; without
            ' them, every file shows as latest.
            Dim status As VersionStatus = objectIsLatest(activeDoc)
            If status = VersionStatus.IsLatest Then
                data.AppendLine(String.Format("<caption>{0}</caption>", System.IO.Path.GetFileName(mfn)))
            ElseIf status = VersionStatus.IsModified Then
                data.AppendLine(String.Format("<caption class=""orange"">{0}</caption>", System.IO.Path.GetFileName(mfn)))
            Else
                data.AppendLine(String.Format("<caption class=""red"">{0}</caption>", System.IO.Path.GetFileName(mfn)))
            End If
            data.AppendLine("<thead><tr><td rowspan=""2""></td></tr></thead>")
            data.AppendLine("<tbody>")
            Dim fieldsToDisplay As IParameterList

            If recursive Then
                '>>>Begin recursive>>>
                Dim xplmDoc As IXPlmDocument = DoTraverseModel(mfn, MGlobal.TraverseMode.ForViewing)
                If xplmDoc Is Nothing Then
                    log(g_LogLevel_BugTracing, "TraverseModel produced Nothing")
                    Exit Sub
                End If
                'getPLMKnownStatus does not long need these information, but getLocalVersions without ModelFullName does not deliver any local version information
                'getPLMKnownStatus is necessary to detect newly created files
                'And getLocalVersions is necessary here to detect New Version Available
                adaptTraverseModelResult(xplmDoc, Nothing, False)
                Dim docColl As CXPlmDocumentCollection = Nothing
                Dim mmDocColl As CXPlmMultiMapDocumentCollection = Nothing
                ' Flattening with member distinction gives one document per path and member for
                ' the bulk calls.
                Flat(xplmDoc, docColl, mmDocColl, True, False, False)
                getFileDetailsBulk(docColl)
                getLocalVersions(docColl)

                'copy local version information to the xplmDoc where the check-out operation may work
                '<<<Begin WORKAROUND Copy local version information to XPlmDoc acting to CreoParametric>>>
                For Each child As IXPlmDocument In docColl
                    ' The queried fields are copied back into every matching node of the tree,
                    ' because the table is built from the tree, not from the flat list.
                    updateChildren(xplmDoc, child)
                Next
                '<<<End WORKAROUND Copy latest version information to XPlmDoc acting to CreoParametric>>>

                fieldsToDisplay = xplmUtilities.GetXmlParameterList(transactionXmlFile, "ShowInfoInInternalBrowser", Nothing)

                data.AppendLine(String.Format("<tr>"))
                data.AppendLine("<th scope=""row""></th>")
                For Each field As CField In fieldsToDisplay.FieldCollection
                    data.AppendLine(String.Format("<th scope=""row"">{0}</th>", field.Name))
                Next
                data.AppendLine(String.Format("</tr>"))

                ' Nothing passes 0 for the integer parameters, so the root row gets id 1 and
                ' parent id 0.
                addObjectsToHtml(data, xplmDoc, Nothing, Nothing, Nothing, Nothing)
                '<<<End recursive<<<
            Else
                ' The transaction is evaluated against the active document, and its fields become
                ' name/value rows.
                fieldsToDisplay = xplmUtilities.GetXmlParameterList(transactionXmlFile, "ShowInfoInInternalBrowser", activeDoc)
                For Each field As CField In fieldsToDisplay.FieldCollection
                    data.AppendLine(String.Format("<tr>"))
                    data.AppendLine(String.Format("<th scope=""row"">{0}</th><td>{1}</td>", field.Name, field.StringValue))
                    data.AppendLine(String.Format("</tr>"))
                Next
            End If

            data.AppendLine("<tfoot><tr><th scope=""row""></th><td></td></tr></tfoot>")
            data.AppendLine("</tbody>")
            data.AppendLine("</table>")

            Dim cachedInfoStrings As String
            ' A missing template throws after the table was built, ending in errorhandler.
            If IO.File.Exists(infoPanelTemplate) Then
                cachedInfoStrings = IO.File.ReadAllText(infoPanelTemplate)
            Else
                Throw New Exception(String.Format("File {0} not exist!", infoPanelTemplate))
            End If
            ' The template must contain {INFO_TABLE} literally; without it, the page is shown
            ' without the table.
            cachedInfoStrings = cachedInfoStrings.Replace("{INFO_TABLE}", data.ToString())
            Dim cachedInfoFile As String = IO.Path.Combine(Environment.GetEnvironmentVariable("TEMP"), IO.Path.GetFileName(infoPanelTemplate))
            ' A failed delete is only logged, and WriteAllText overwrites the file anyway.
            If IO.File.Exists(cachedInfoFile) Then
                Try
                    IO.File.Delete(cachedInfoFile)
                    log(7, String.Format("Successfully deleted info file ""{0}"" before writing new content!", cachedInfoFile))
                Catch ex As Exception
                    log(7, String.Format("Unable to delete info file ""{0}"" before writing new content!", cachedInfoFile))
                End Try
            End If

            ' The temp file keeps the template's name, so every call overwrites the same file.
            IO.File.WriteAllText(cachedInfoFile, cachedInfoStrings)
            xplmCAD.ShowURLInInternalBrowser(cachedInfoFile)

            ActivateCreoParametricWindow(mfn)
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Sub

    ''' <summary>
    ''' For every node in the tree whose ModelFullName and ModelMemberName match the source
    ''' document, ignoring case, the source fields the node lacks are added. Existing fields are
    ''' never overwritten. The whole tree is walked, so every occurrence gets filled.
    ''' </summary>
    Public Sub updateChildren(iDocToUpdate As IXPlmDocument, xplmDocSourceData As IXPlmDocument)
        Dim mfn As String = xplmDocSourceData.ParameterList.FieldCollection.getItemByName2("ModelFullName")
        Dim modelMemberName As String = xplmDocSourceData.ParameterList.FieldCollection.getItemByName2("ModelMemberName")
        Dim mfnToUpdate As String = iDocToUpdate.ParameterList.FieldCollection.getItemByName2("ModelFullName")
        Dim modelMemberNameToUpdate As String = iDocToUpdate.ParameterList.FieldCollection.getItemByName2("ModelMemberName")

        If stringEqualsIgnoreCase(mfn, mfnToUpdate) AndAlso stringEqualsIgnoreCase(modelMemberName, modelMemberNameToUpdate) Then
            For Each sourceDataField As IField In xplmDocSourceData.ParameterList.FieldCollection
                If iDocToUpdate.ParameterList.FieldCollection.getItemByName(sourceDataField.Name) Is Nothing Then
                    iDocToUpdate.ParameterList.FieldCollection.AddField(sourceDataField.Name, sourceDataField.Value)
                End If
            Next
        End If

        If Not iDocToUpdate.Children Is Nothing Then
            For Each child As IXPlmDocument In iDocToUpdate.Children
                updateChildren(child, xplmDocSourceData)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes one table row per node and recurses into its children. Duplicates (same name and
    ''' member, ignoring case) are skipped only among siblings, because each parent starts a new
    ''' list. The root call passes Nothing, so the root itself is never filtered. A suppressed node
    ''' gets no row, but its children are still written. The row ids count up through the whole
    ''' tree, and each row carries the id of its parent's row.
    ''' </summary>
    Public Sub addObjectsToHtml(ByVal data As Text.StringBuilder, ByVal iDoc As IXPlmDocument, ByVal parentDoc As IXPlmDocument, ByRef id As Integer, ByVal parentId As Integer, ByVal alreadyDisplayedObjects As Generic.List(Of String))
        id = id + 1
        Dim modelIsSuppressed As String = iDoc.ParameterList.FieldCollection.getItemByName2("ModelIsSuppressed")
        Dim mfn As String = iDoc.ParameterList.FieldCollection.getItemByName2("ModelFullName")
        Dim modelMemberName As String = iDoc.ParameterList.FieldCollection.getItemByName2("ModelMemberName")

        'There are Creo Parametric files, which are using several times in assemblies AND these objects are shown having the same modelMemberName
        'sort out these objects
        If (alreadyDisplayedObjects Is Nothing) OrElse Not alreadyDisplayedObjects.Contains(mfn & modelMemberName, StringComparer.OrdinalIgnoreCase) Then
            If Not GetBoolFromStringVal(modelIsSuppressed) Then
                'There are Creo Parametric files, which are using several times in assemblies
                'sort out these objects
                If Not alreadyDisplayedObjects Is Nothing Then alreadyDisplayedObjects.Add(mfn & modelMemberName)
                Dim status As VersionStatus = objectIsLatest(iDoc)
                If status = VersionStatus.IsLatest Then
                    data.AppendLine(String.Format("<tr id=""{0}"" data-parent-id=""{1}"">", id, parentId))
                ElseIf status = VersionStatus.IsModified Then
                    data.AppendLine(String.Format("<tr id=""{0}"" class=""modified"" data-parent-id=""{1}"">", id, parentId))
                Else
                    data.AppendLine(String.Format("<tr id=""{0}"" class=""outdated"" data-parent-id=""{1}"">", id, parentId))
                End If
                ' Evaluated per node with the same alias as the header row, so the cells line up
                ' with the header columns.
                Dim fieldsToDisplay As IParameterList = xplmUtilities.GetXmlParameterList(transactionXmlFile, "ShowInfoInInternalBrowser", iDoc)
                addIndent(data, iDoc)
                For Each field As CField In fieldsToDisplay.FieldCollection
                    data.AppendLine(String.Format("<td>{0}</td>", field.StringValue))
                Next
                data.AppendLine(String.Format("</tr>"))
            End If

            If Not iDoc.Children Is Nothing Then
                ' Children refer to this node's id; the shared counter keeps counting from there.
                parentId = id
                'We must not define new default values, because it causes in this case an exception during debugging, but in production should work.
                'Anyway we define a new list
                alreadyDisplayedObjects = New Generic.List(Of String)
                For Each child As IXPlmDocument In iDoc.Children
                    addObjectsToHtml(data, child, iDoc, id, parentId, alreadyDisplayedObjects)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the indent cell from ModelLevel. Level 1, or a missing or non-numeric value, gives an
    ''' empty cell, and level 2 an arrow image. A level n above 2 gives a space, n-2 pairs of
    ''' non-breaking spaces and the arrow, so level 4 has two pairs. A level of 0 or less also gets
    ''' the space and arrow, because the loop then does not run.
    ''' </summary>
    Public Sub addIndent(ByVal data As Text.StringBuilder, ByVal iDoc As IXPlmDocument)
        Dim arrowPath As String = xplmUtilities.GetRootDir() & "graphics\3ds_ArrowRight_24x24.png"
        Dim level As Integer = 1
        Dim levelFieldValue As String = iDoc.ParameterList.FieldCollection.getItemByName2("ModelLevel")
        Dim indentValue As String = ""
        If Not String.IsNullOrEmpty(levelFieldValue) Then
            Try
                level = CInt(levelFieldValue)
            Catch
            End Try
        End If

        If level = 1 Then
        ElseIf level = 2 Then
            indentValue = String.Format("<img src=""{0}"" alt=""-->"" />", arrowPath)
        Else
            indentValue = " "
            For j As Integer = 1 To level - 2 Step 1
                indentValue = indentValue & "&nbsp;&nbsp;"
            Next
            indentValue = indentValue & String.Format("<img src=""{0}"" alt=""-->"" />", arrowPath)
        End If

        data.AppendLine(String.Format("<td class=""indent"">{0}</td>", indentValue))
    End Sub
#End Region

#Region "File Operations"

    ''' <summary>
    ''' Compares mlLocalVersion with mlLatestVersion. If either is empty, or both are equal, the
    ''' result is IsLatest. A local version of "-1" gives IsModified even when both match; anything
    ''' else gives IsOutdated. Examples: 5 and 5 are latest, 3 and 5 outdated, -1 and 5 modified.
    ''' After an exception, errorhandler runs and IsOutdated is returned.
    ''' </summary>
    Public Function objectIsLatest(doc As IXPlmDocument) As VersionStatus
        objectIsLatest = VersionStatus.IsOutdated
        Try
            logStart(10)
            Dim localFileLocalVersion As String = doc.ParameterList.FieldCollection.getItemByName2("mlLocalVersion")
            Dim localFileLatestVersion As String = doc.ParameterList.FieldCollection.getItemByName2("mlLatestVersion")

            ' Or evaluates both tests; either empty value counts as latest.
            If String.IsNullOrEmpty(localFileLocalVersion) Or String.IsNullOrEmpty(localFileLatestVersion) Then
                log(10, "localVersion and/or latestVersion is not set.")
                Return VersionStatus.IsLatest
            Else
                If String.Compare(localFileLocalVersion, localFileLatestVersion) = 0 Then
                    log(10, "Object is loaded in latest version.")
                    objectIsLatest = VersionStatus.IsLatest

                End If

                ' Checked after the equality test, so the modified state wins.
                If String.Compare(localFileLocalVersion, "-1") = 0 Then
                    objectIsLatest = VersionStatus.IsModified
                End If
            End If

        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(10)
        End Try

    End Function
#End Region

#Region "Register/Unregister CAD ConnectId PID file"
    ''' <summary>
    ''' Writes the current CAD connect id into the configured file, replacing any old one. The
    ''' startup routine below waits for this file to appear. A blank path skips both steps, and
    ''' delete or write failures are only logged.
    ''' </summary>
    Public Sub RegisterCreoParametricPDMPConnectionIdPIDFile()
        Try
            logStart(g_LogLevel_BugTracing)
            If ConnectionIdPidFile.Trim.Length > 0 Then
                If IO.File.Exists(ConnectionIdPidFile) Then
                    Try
                        IO.File.Delete(ConnectionIdPidFile)
                    Catch ex As Exception
                        log(7, String.Format("Error during deleting CreoParametricPDMPConnectionIdPIDFile ({2}) {0}{1}", vbCrLf, ex.ToString(), ConnectionIdPidFile))
                    End Try
                End If

                Try
                    log(7, "Generating CreoParametricPDMPConnectionIdPIDFile")
                    Dim ConnectId As String = xplmCAD.GetProEngineerConnectId
                    IO.File.WriteAllText(ConnectionIdPidFile, ConnectId)
                    log(7, String.Format("CreoParametricPDMPConnectionIdPIDFile generated with ProE ConnectId {0}", ConnectId))
                Catch ex As Exception
                    log(7, String.Format("Error during writing CreoParametricPDMPConnectionIdPIDFile ({2}) {0}{1}", vbCrLf, ex.ToString(), ConnectionIdPidFile))
                End Try
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the connect-id file, so the startup routine launches the script again next time. A
    ''' failed delete is only logged.
    ''' </summary>
    Public Sub UnregisterCreoParametricPDMPConnectionIdPIDFile()
        Try
            logStart(g_LogLevel_BugTracing)
            If IO.File.Exists(ConnectionIdPidFile) Then
                Try
                    IO.File.Delete(ConnectionIdPidFile)
                Catch ex As Exception
                    log(7, String.Format("Error during deleting CreoParametricPDMPConnectionIdPIDFile ({2}) {0}{1}", vbCrLf, ex.ToString(), ConnectionIdPidFile))
                End Try
            End If
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            logEnd(g_LogLevel_BugTracing)
        End Try
    End Sub
#End Region

#Region "Start Creo Parametric"
    ''' <summary>
    ''' Starts the CAD session when needed and waits for it. The configuration is reloaded, and if a
    ''' connect-id file is configured but absent, the startup script is launched. The loop then
    ''' checks for the file once a second, at most 21 times, so the wait is about 21 seconds at
    ''' most. A counter of 21 skips waiting when the file already exists or no path is set, and with
    ''' no path the script is not started either. Errors go to errorhandler.
    ''' </summary>
    Public Sub startProE()
        Try
            logStart(2)

            'Load General configuration
            xplmUtilities.ReadXmlConfigurationFiles()

            Dim loopCounter As Long = 0

            ' Read from the freshly loaded configuration rather than from the value cached at
            ' init.
            Dim PidFile As String = xplmUtilities.GetProperty("CreoParametricPDMPConnectionIdPIDFile")
            Dim PDMPStartupScript As String = xplmUtilities.GetProperty("CreoParametricPDMPStartupScript")

            If PidFile IsNot Nothing AndAlso PidFile.Trim.Length > 0 AndAlso Not IO.File.Exists(PidFile) Then
                log(4, "Start Creo Parametric..")
                Dim myProcess As Process = New Process()
                myProcess.StartInfo.FileName = PDMPStartupScript
                myProcess.Start()
            Else
                log(4, "Creo Parametric already running")
                loopCounter = 21
            End If

            ' Each pass sleeps before checking, so even a file that is already there costs one
            ' second.
            While loopCounter <= 20
                System.Threading.Thread.Sleep(1000)
                If PidFile IsNot Nothing AndAlso PidFile.Trim.Length > 0 AndAlso IO.File.Exists(PidFile) Then
                    log(4, "Creo Parametric was already finished initialized")
                    Exit While
                Else
                    loopCounter = loopCounter + 1
                End If
            End While
        Catch ex As Exception
            errorhandler(exception:=ex)
        Finally
            log(4, "Start Creo Parametric function ends now")
            logEnd(2)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The values match the integers read from the silent-mode property: 0 for NonSilent and 1 for
    ''' Silent. ComVisible(False) keeps the enum out of the COM type export.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Private Enum ErrorHandlerType As Long
        NonSilent = 0
        Silent = 1
    End Enum

End Module
