' Routes vault events to handler code and keeps version files, as recognised by IsCreoVersionFile,
' in step with their non-versioned source files. HandleEvent and HandleDebugFunction look up an
' event name in the transaction XML file and run each row of its Methods table, either by a
' late-bound call on one shared CMainModule instance or through a script engine via RunMacro2.
' PreAddAction and PostAddAction read the same two fields, mbsStrData1 and mbsStrData2: the first
' copies the vault-side version file over the source on disk, and the second queues the source for
' a bulk add and deletes the version file. PreRenameAction refuses renames made outside the rename
' command when other models still use the file, and loginToThisVault first picks and connects the
' vault view it needs. Most other subs only write a trace entry.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports PDMPConnector
Imports System.IO
Imports System.Windows.Forms
Imports PDMPConnector.MUtilities

Friend Module MEvent

	''' <summary>
	''' One instance is created when the module is first used, and every method HandleEvent calls by
	''' name runs on it, so any state it keeps is shared across all events.
	''' </summary>
	Private m_MainModule As CMainModule = New CMainModule

	''' <summary>
	''' Triggers the execution of a script function (nMethodID)
	''' </summary>
	''' <param name="eventName">The id code of a PDM-System-Function (eventName)</param>
	''' <param name="pInput">XPLM Document as Input informations for the method</param>
	''' <param name="pOutput">XPLM Document as output  informations of the method</param>
	''' <returns>Success or failure</returns>
	Public Function HandleEvent(ByVal eventName As String, ByRef pInput As XPlmComDataTypes.CXPlmDocument, ByRef pOutput As XPlmComDataTypes.CXPlmDocument) As Boolean
		Try
			' Paired with logEnd(2) in the Finally block, so the closing log entry is written even
			' when a called method throws.
			logStart(2) ' Print log start
			' Stays False if anything below throws, so after errorhandler runs the caller gets
			' False; True is set only once every row has been processed.
			HandleEvent = False
			Dim xpListIn As XPlmComDataTypes.IParameterList = Nothing
			Dim tab As XPlmComDataTypes.ITable


			' When this returns Nothing, nothing runs and the function still returns True.
			xpListIn = xplmUtilities.GetXmlParameterList(transactionXmlFile, eventName, Nothing)

			If Not xpListIn Is Nothing Then
				tab = xpListIn.TableCollection.getItemByName("Methods")
				If Not tab Is Nothing Then
					Dim fieldCollection As XPlmComDataTypes.CFieldCollection
					' Rows run in table order; an exception from one row ends the loop, so later
					' rows are skipped.
					For Each fieldCollection In tab.FieldCollectionTable
						Dim methodName As String = fieldCollection.getItemByName2("methodName")
						Dim automate As String = fieldCollection.getItemByName2("automate")
						Dim question As String = fieldCollection.getItemByName2("question")
						' automate decides how a row runs: "0" skips it, "1" runs it
						' unconditionally and "2" asks the user first; any other value also does
						' nothing.
						If automate <> "0" Then
							If automate = "1" Then
								' CallByName resolves methodName at run time against m_MainModule
								' and passes both documents; a name with no matching method raises
								' an exception, which ends processing of this event.
								CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
							End If
							If automate = "2" Then
								' Blocks until the user answers; only Yes runs the method, and the
								' question text comes from the same row.
								Dim result As MsgBoxResult = MsgBox(question, MsgBoxStyle.Question + MsgBoxStyle.YesNo)
								If result = MsgBoxResult.Yes Then
									CallByName(m_MainModule, methodName, CallType.Method, pInput, pOutput)
								End If

							End If
						End If

					Next
				End If
			End If
			HandleEvent = True

		Catch ex As Exception
			errorhandler(ex)
		Finally
			logEnd(2)
		End Try
	End Function


	''' <summary>
	''' Runs every activated script macro configured for debugFunctionName and reports status
	''' through a RETURN structure in pOutput; unlike HandleEvent, exceptions reach the caller
	''' instead of becoming a False result.
	''' </summary>
	Public Function HandleDebugFunction(
	 ByVal debugFunctionName As String,
	 ByRef pInput As XPlmComDataTypes.IXPlmDocument,
	 ByRef pOutput As XPlmComDataTypes.IXPlmDocument) As Boolean
		Try
			logStart(2) ' Print log start

			HandleDebugFunction = False
			Dim xpListIn As XPlmComDataTypes.IParameterList = Nothing
			Dim tab As XPlmComDataTypes.ITable

			Dim returnStructure As XPlmComDataTypes.CStructure = New XPlmComDataTypes.CStructure
			Dim rTypField As XPlmComDataTypes.CField = New XPlmComDataTypes.CField
			Dim rMsgField As XPlmComDataTypes.CField = New XPlmComDataTypes.CField
			returnStructure.Name = "RETURN"
			' Replaces any parameter list already in pOutput, so the output starts with only the
			' RETURN structure, with TYPE "S" and an empty MESSAGE.
			pOutput.ParameterList = New XPlmComDataTypes.CParameterList
			pOutput.ParameterList.StructureCollection.Add(returnStructure)
			rTypField.Name = "TYPE"
			rTypField.Value = "S"
			returnStructure.FieldCollection.Add(rTypField)
			rMsgField.Name = "MESSAGE"
			rMsgField.Value = ""
			returnStructure.FieldCollection.Add(rMsgField)

			' A failed lookup becomes the warning "W" with the error text instead of aborting;
			' xpListIn then stays Nothing, no macro runs and the function still returns True.
			Try
				xpListIn = xplmUtilities.GetXmlParameterList(transactionXmlFile, debugFunctionName, Nothing)
			Catch ex As Exception
				rTypField.Value = "W"
				rMsgField.Value = Err.Description
			End Try

			If Not xpListIn Is Nothing Then
				tab = xpListIn.TableCollection.getItemByName("Methods")
				If Not tab Is Nothing Then
					Dim fieldCollection As XPlmComDataTypes.CFieldCollection
					For Each fieldCollection In tab.FieldCollectionTable
						Dim scriptEngine As String = fieldCollection.getItemByName2("scriptengine")
						Dim methodName As String = fieldCollection.getItemByName2("methodName")
						Dim activated As String = fieldCollection.getItemByName2("activated").ToUpper
						' A row runs only when scriptengine and methodName are both non-blank
						' after trimming and activated equals TRUE in any letter case, e.g. "True"
						' or "true".
						If scriptEngine.Trim.Length <> 0 AndAlso methodName.Trim.Length <> 0 AndAlso activated = "TRUE" Then
							xplmUtilities.RunMacro2(scriptEngine, methodName, pInput, pOutput)
							' rTypField sits inside pOutput's RETURN structure, so a macro that
							' sets TYPE to "E" stops the loop here with MESSAGE as the exception
							' text, and later rows do not run; the comparison is case-sensitive.
							If String.Equals(rTypField.StringValue, "E") Then
								Throw New Exception(rMsgField.StringValue)
							End If
						End If
					Next
				End If
			End If
			HandleDebugFunction = True
		Catch ex As Exception
			' Rethrows with the original stack trace; logEnd(2) still runs in Finally.
			Throw

		Finally
			logEnd(2)
		End Try
	End Function

	''' <summary>
	''' This sub and the others below that only call log, down to PostLabelAddItemAction, write one
	''' bug-tracing entry and do nothing else with their arguments.
	''' </summary>
	Public Sub MenuAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'Menu' gets executed")

	End Sub

	Public Sub SerialNoAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'SerialNo' gets executed")

	End Sub

	Public Sub PreLockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreLock' gets executed")

	End Sub

	Public Sub PostLockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostLock' gets executed")
	End Sub

	Public Sub PreUnlockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreUnlock' gets executed")
	End Sub

	Public Sub PostUnlockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostUnlock' gets executed")
	End Sub

	Public Sub PreUndoLockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreUndoLock' gets executed")
	End Sub

	Public Sub PostUndoLockAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostUndoLock' gets executed")

	End Sub

	Public Sub PreStateAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreState' gets executed")
	End Sub
	Public Sub PostStateAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostState' gets executed")
	End Sub
	''' <summary>
	''' For a pair of version files, updates the non-versioned source on disk from the vault-side
	''' version file before the add; any other pair of paths is left alone.
	''' </summary>
	Public Sub PreAddAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection, ByVal allselectedFiles As XPlmComDataTypes.IFieldCollectionTable, ByVal outdatedVersionFile As Boolean)
		Try
			logStart(4)
			log(g_LogLevel_BugTracing, "Event 'PreAdd' gets executed")
			' Outdated version files are skipped before either field is read.
			If outdatedVersionFile Then
				log(g_LogLevel_BugTracing, "Outdated version file: No action")
				Exit Sub
			End If
			Dim oldPDMFile As String = pInputFieldColl.getItemByName2("mbsStrData2")   ' backend file of old  version (added to PDM)
			Dim newWinEXPLFile As String = pInputFieldColl.getItemByName2("mbsStrData1") ' windows explorer  file (actual added from previous lock)
			' Both paths must be version files; if only one of them is, nothing is copied.
			If IsCreoVersionFile(oldPDMFile) AndAlso IsCreoVersionFile(newWinEXPLFile) Then
				' Both are Creo Parametric version files
				log(g_LogLevel_BugTracing, "PreAdd: Creo Parametric version file found")
				' removeVersionExtension maps a version file path to its non-versioned source
				' path, which is the copy target here.
				Dim sourceNewWinEXPLFile As String = removeVersionExtension(newWinEXPLFile)
				If File.Exists(sourceNewWinEXPLFile) Then
					' Source file exist (not deleted)
					If (File.GetAttributes(sourceNewWinEXPLFile) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
						log(g_LogLevel_BugTracing, "PreAdd: Cannot overwrite file since it is read-only")
						' Overwriting source file with read-only attribute fails.
						' The file is not saved now and the user is not informed.
					Else
						log(g_LogLevel_BugTracing, "PreAdd: Overwriting file")
						' The True argument lets the copy replace the existing source file.
						File.Copy(oldPDMFile, sourceNewWinEXPLFile, True)
						log(g_LogLevel_BugTracing, "PreAdd: Overwriting file done")
					End If
				Else
					' Source file doesn't exist (was deleted)
					Dim sourceOldPDMFile As String = removeVersionExtension(oldPDMFile)
					' With the source gone, the path is taken from the vault-side file instead,
					' and the file is recreated only when the user selected that non-versioned
					' file as well; otherwise nothing is copied.
					If nonVersionedFileIsSelectedToo(sourceOldPDMFile, allselectedFiles) Then
						' If the non-versioned file  is selected too in the Explorer the not versioned file is overwritten
						log(g_LogLevel_BugTracing, "PreAdd: Overwrite source non-versioned file with version file")
						File.Copy(oldPDMFile, sourceOldPDMFile, True)
						log(g_LogLevel_BugTracing, "PreAdd: Source non-versioned file overwritten with version file")
					End If
				End If

			End If

		Catch ex As Exception
			' Copy and attribute errors reach the caller; logEnd(4) runs in Finally.
			Throw

		Finally
			logEnd(4)
		End Try
	End Sub

	''' <param name="allselectedFiles"> all files selected to new vault step</param>
	''' <param name="filesToAddDictionary"> list of version files and their names after being renamed that should be deleted from  file system.  </param>
	Public Sub PostAddAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection, ByVal allselectedFiles As XPlmComDataTypes.IFieldCollectionTable, ByVal outdatedVersionFile As Boolean, ByVal filesToAddDictionary As Dictionary(Of String, String))
		' filesToAddDictionary belongs to the caller and is mutated here; it may already hold
		' entries, so a repeated oldPDMFile key is skipped rather than added twice.
		Try
			logStart(4)
			log(g_LogLevel_BugTracing, "Event 'PostAdd' gets executed")
			Dim oldPDMFile As String = pInputFieldColl.getItemByName2("mbsStrData2")   ' backend file of old  version (added to PDM)
			Dim newWinEXPLFile As String = pInputFieldColl.getItemByName2("mbsStrData1") ' windows explorer  file (actual added from previous lock)
			If IsCreoVersionFile(oldPDMFile) AndAlso IsCreoVersionFile(newWinEXPLFile) Then
				' Both are Creo Parametric version files
				log(g_LogLevel_BugTracing, "PostAdd: Creo Parametric version file found")

				' Outdated files and files whose source was selected too are not queued, but they
				' still reach the deletion below.
				If outdatedVersionFile Then
					log(g_LogLevel_BugTracing, "PostAdd: Outdated version file: No action in PDM")
				Else
					If nonVersionedFileIsSelectedToo(removeVersionExtension(oldPDMFile), allselectedFiles) Then
						log(g_LogLevel_BugTracing, "PostAdd: No action: The non-versioned file is selected too in the Explorer")
					Else
						Dim nonVersionedFileName As String = removeVersionExtension(newWinEXPLFile)
						' A Nothing connection ends the sub here, so neither queuing nor deletion
						' of the version file happens.
						If connectToSolidWorksPdm(nonVersionedFileName) Is Nothing Then
							Exit Sub
						End If


						' file  is not added to vault yet --- > add the file
						' in step  preadd the old added to vault version file should be overwritten from new windows explorer PTC file
						If Not IsFileAlreadyAddedTOVault(nonVersionedFileName) Then
							' file  was not add to pdm
							If Not filesToAddDictionary.ContainsKey(oldPDMFile) Then

								' Reached only for files not yet in the vault and not already
								' queued; the key is the vault-side version file and the value is
								' the non-versioned path, removeVersionExtension(newWinEXPLFile),
								' under which the bulk call adds it.
								log(g_LogLevel_BugTracing, "PostAdd: Add file to the list for bulk call to Add Files")
								filesToAddDictionary.Add(oldPDMFile, nonVersionedFileName)
							End If
							log(g_LogLevel_BugTracing, "PostAdd: Add ")

						Else
							' file is already added to PDM vault
						End If


						'NOTE:  Files should be added with bulk call.

					End If
				End If
				' Delete creo Parametric version file.
				' PDM deletes the file from  file system although tyhe file is linked to a new vault
				log(g_LogLevel_BugTracing, "Delete creo Parametric version file " & newWinEXPLFile)
				' Deletion runs for every pair of version files that got this far, including
				' outdated ones and those whose source was selected too.
				Dim deleteResultDoc As XPlmComDataTypes.IXPlmDocument = DeleteFileInSolidWorksPDM(newWinEXPLFile) ' ' Call PDM Pro Delete  to delete File from disk
				log(10, "DeleteFileInSolidWorksPDM ready")
				' A Nothing result, or one without children, is only logged and is not treated as
				' an error.
				If Not deleteResultDoc Is Nothing AndAlso Not deleteResultDoc.Children Is Nothing Then
					log(10, "PDMPDelete returns XPLM document: " & deleteResultDoc.toString(0))
					' The first child that carries an errormessage field ends the sub, so
					' "Deletion done" is logged only when no child reports an error.
					For Each newFileDetail As XPlmComDataTypes.IXPlmDocument In deleteResultDoc.Children
						If Not newFileDetail.ParameterList.FieldCollection.getItemByName("errormessage") Is Nothing Then
							log(g_LogLevel_BugTracing, "Error during deletion of file")
							Return
						End If
					Next
					log(g_LogLevel_BugTracing, "Deletion done")
				Else
					log(10, "PDMPDelete returns empty XPLM document.")
				End If
			End If

		Catch ex As Exception
			Throw

		Finally
			logEnd(4)
		End Try
	End Sub

	Public Sub PreDeleteAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreDelete' gets executed")
	End Sub

	Public Sub PostDeleteAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostDelete' gets executed")
	End Sub

	''' <summary>
	''' Checks a rename before it happens: only data files usable as references are checked, and a
	''' rename not started by the rename command is refused by throwing when other models still use
	''' the file.
	''' </summary>
	Public Sub PreRenameAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection, ByVal vault As String)
		Try
			logStart(4)
			log(4, "Event 'PreRename' gets executed")
			Dim oldFileName As String = pInputFieldColl.getItemByName2("mbsStrData1")  'sFileName
			Dim newFileName As String = pInputFieldColl.getItemByName2("mbsStrData2")  'sNewPathFile

			log(4, String.Format("Old file: {0}, New file: {1}", oldFileName, newFileName))

			' Files that isCreoParametricDataFileUsableAsReference rejects are never checked, so
			' their renames always pass.
			If Not isCreoParametricDataFileUsableAsReference(oldFileName) Then
				Exit Sub
			End If
			' Rename a file directly in the explorer is blocked
			' Only the Windows Explorer command "Rename"  (not the right mousebutton command Rename) from the Creo Parametric menü is permitted
			' The call should be forbidden to all Windows Explorer applications                  
			' but I found no way to allow the Renaming from different applications  other than the Windows Explorer command "Rename"
			If String.IsNullOrEmpty(xplmGlobalService.GetProperty("InRename")) Then
				' The PreRename event is NOT called from the Creo Parametric command  Rename
				' It could be called from the Windows Explorer command Rename 

				log(3, "Pre Rename Event NOT called from the Creo Parametric command 'Rename'. ")

				' Reached only when the InRename global property is null or empty; if this setting
				' parses as true, the rename passes without any where-used check.
				If GetBoolFromStringVal(xplmUtilities.GetProperty("AllowRenameInWindowsExplorerAlthoughReferencesMayBeBroken")) Then
					Exit Sub
				End If
				' This lets the ObjektID become available since it is the same for all vaults
				loginToThisVault(vault)
				' getFileDetails takes a collection of request documents; here it holds one, which
				' carries the file and folder IDs from the event fields.
				Dim cicXPlmDocumentColl As XPlmComDataTypes.CXPlmDocumentCollection = New XPlmComDataTypes.CXPlmDocumentCollection
				' utilize the ComApi ComponentInterface to get the ModelFullName of the PDMPerson
				Dim cicxpldoc As XPlmComDataTypes.IXPlmDocument = New XPlmComDataTypes.CXPlmDocument
				cicxpldoc.ParameterList = New XPlmComDataTypes.CParameterList
				cicxpldoc.ParameterList.FieldCollection = New XPlmComDataTypes.CFieldCollection

				Dim objectIDForVault1 As String = pInputFieldColl.getItemByName2("mlObjectID1")
				Dim objectIDFolder As String = pInputFieldColl.getItemByName2("mlObjectID2")

				log(4, String.Format("Old file ID: {0}, Old folder ID: {1}", objectIDForVault1, objectIDFolder))

				cicxpldoc.ParameterList.FieldCollection.AddField("FileID", objectIDForVault1)
				cicxpldoc.ParameterList.FieldCollection.AddField("FolderID", objectIDFolder)
				cicXPlmDocumentColl.Add(cicxpldoc)
				' Item(1) is the detail document for that single request, and its ModelFullName is
				' the key for GetWhereUsed, so getFileDetails must return at least one entry.
				Dim whereUsedDocuments As XPlmComDataTypes.IXPlmDocumentCollection = GetWhereUsed(getFileDetails(cicXPlmDocumentColl).Item(1).ParameterList.FieldCollection.getItemByName2("ModelFullName"))
				' A single referencing model is enough to throw; the text comes from xplmApp
				' message PDMP0113 and the exception propagates to the caller of this event.
				If Not whereUsedDocuments Is Nothing AndAlso Not whereUsedDocuments.Count = 0 Then

					' File cannot be renamed since is has been used in other Creo Parametric files. 
					Throw New Exception(xplmApp.GetMessage("PDMP0113"))

				End If
			Else

				log(3, "Pre Rename Event called from the Creo Parametric command 'Rename'. ")
			End If


		Catch ex As Exception
			Throw ex
		Finally
			logEnd(4)
		End Try

	End Sub


	Public Sub PostRenameAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		' Only traces the event; any exception is rethrown and logEnd(4) still runs in Finally.
		Try
			logStart(4)

			log(g_LogLevel_BugTracing, "Event 'PostRename' gets executed")


		Catch ex As Exception
			Throw
		Finally
			logEnd(4)
		End Try
	End Sub


	Public Sub PreShareAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreShare' gets executed")
	End Sub

	Public Sub PostShareAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostShare' gets executed")
	End Sub

	Public Sub PreCopyAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreCopy' gets executed")
	End Sub

	Public Sub PostCopyAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostCopy' gets executed")
	End Sub

	Public Sub PreMoveAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection, ByVal vault As String)
		log(g_LogLevel_BugTracing, "Event 'PreMove' gets executed")

	End Sub

	Public Sub PostMoveAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostMove' gets executed")
	End Sub

	Public Sub InstallAddinAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'InstallAddinAction' gets executed")
	End Sub

	Public Sub UninstallAddinAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'UninstallAddin' gets executed")
	End Sub

	Public Sub PreGetAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreGet' gets executed")
	End Sub

	Public Sub PostGetAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostGet' gets executed")
	End Sub

	Public Sub PreAddFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreAddFolder' gets executed")
	End Sub

	Public Sub PostAddFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostAddFolder' gets executed")
	End Sub

	Public Sub PreDeleteFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreDeleteFolder' gets executed")
	End Sub

	Public Sub PostDeleteFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostDeleteFolder' gets executed")
	End Sub

	Public Sub PreRenameFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreRenameFolder' gets executed")
	End Sub

	Public Sub PostRenameFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostRenameFolder' gets executed")
	End Sub

	Public Sub PreMoveFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreMoveFolder' gets executed")
	End Sub

	Public Sub PostMoveFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostMoveFolder' gets executed")
	End Sub

	Public Sub PreCopyFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreCopyFolder' gets executed")
	End Sub

	Public Sub PostCopyFolderAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostCopyFolder' gets executed")
	End Sub

	Public Sub CardButtonAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'CardButton' gets executed")
	End Sub

	Public Sub CardInputAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'CardInput' gets executed")
	End Sub

	Public Sub CardListSrcAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'CardListSrc' gets executed")
	End Sub

	Public Sub TaskSetupAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskSetupAction' gets executed")
	End Sub

	Public Sub TaskSetupButtonAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskSetupButton' gets executed")
	End Sub

	Public Sub TaskDetailsAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskDetails' gets executed")
	End Sub

	Public Sub TaskRunAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskRun' gets executed")
	End Sub

	Public Sub TaskLaunchAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskLaunch' gets executed")
	End Sub

	Public Sub TaskLaunchButtonAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'TaskLaunchButton' gets executed")
	End Sub

	Public Sub PreLabelAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreLabel' gets executed")
	End Sub

	Public Sub PostLabelAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostLabel' gets executed")
	End Sub

	Public Sub PreLabelDeleteAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreLabelDelete' gets executed")
	End Sub

	Public Sub PostLabelDeleteAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostLabelDelete' gets executed")
	End Sub

	Public Sub PreLabelModifyAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreLabelModify' gets executed")
	End Sub

	Public Sub PostLabelModifyAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostLabelModify' gets executed")
	End Sub

	Public Sub PreLabelAddItemAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PreLabelAddItem' gets executed")
	End Sub

	Public Sub PostLabelAddItemAction(ByVal pInputFieldColl As XPlmComDataTypes.IFieldCollection)
		log(g_LogLevel_BugTracing, "Event 'PostLabelAddItem' gets executed")
	End Sub

	''' <summary>
	'''  Takes the vault which contains the doc going to be renamed and connects to it. This allows the ObjectID
	''' </summary>
	''' <param name="vault">Vault name</param>
	Private Sub loginToThisVault(ByVal vault As String)
		' Stays empty when no views exist or none match, and the connect call at the end still
		' runs in that case.
		Dim currentVaultView As String = ""
		Dim docVaults As XPlmComDataTypes.IXPlmDocument = getVaultViews()

		If docVaults Is Nothing Then
			log(10, "No Vault Views found")

		Else
			' Candidate view names are the field names of the Result structure, not their values.
			Dim vaultViews As XPlmComDataTypes.IStructure = docVaults.ParameterList.getStructure("Result")
			If vaultViews Is Nothing OrElse vaultViews.FieldCollection.Count < 1 Then
				log(10, "No Vault Views found")
			Else
				For Each VaultView As XPlmComDataTypes.IField In vaultViews.FieldCollection

					Dim vaultName As String = VaultView.Name
					' EndsWith with ignoreCase True and a Nothing culture compares in the current
					' culture and also matches name tails, e.g. vault "Eng" matches "MainEng"; the
					' loop never stops early, so of views X\Eng and Y\eng with vault ENG, Y\eng is
					' chosen.
					If vaultName.EndsWith(vault, True, Nothing) Then
						currentVaultView = vaultName
					End If
				Next

			End If
		End If

		' In Visual Basic "\\" is two literal backslash characters, appended to the chosen view
		' name before connecting.
		connectToSolidWorksPdm(currentVaultView + "\\")
	End Sub
End Module
