' Registers two BricsCAD commands that import an IFC file into the active drawing and export the
' drawing to an IFC file. Each command notes the current message-log position, opens a transaction
' on the active document and passes both to the import or export routine. It commits only if that
' routine returns without throwing, and always disposes the transaction afterwards. Finally it
' shows the messages logged since the noted position if any of them are errors. The import path
' comes from a file dialog that remembers the last choice in user settings, while export writes to
' a fixed path.
Imports System.Collections.ObjectModel
Imports System.IO
Imports TORTERIO.TORTERIOTools

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput


Imports Teigha.Geometry
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.BoundaryRepresentation


Public Class TORTERIO_Main
	Implements Teigha.Runtime.IExtensionApplication

	Private m_Layer0ID As String
	Sub New()
	End Sub

	''' <summary>
	''' Initializes module.
	''' </summary>
	Sub Initialize() Implements IExtensionApplication.Initialize
	End Sub

	''' <summary>
	''' Unregisters module.
	''' </summary>
	Sub Terminate() Implements IExtensionApplication.Terminate
	End Sub

	''' <summary>
	''' Imports IFC.
	''' </summary>
	''' <remarks>
	''' The file is obtained from the user.
	''' </remarks>
	<CommandMethod("TORTERIO_IFCImport")>
	Sub TORTERIO_IFCImport()
		' The message id captured here bounds the check at the end, so only messages logged during
		' this command decide whether the message window is shown.
		Dim la_MsgID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.msgtDEBUG_ALL)
		Dim lo_Doc As Document = Application.DocumentManager.MdiActiveDocument
		Dim lo_Transaction As Transaction = Nothing
		Dim lo_DocLock As DocumentLock = Nothing

		Try
			Dim ls_IFCPath As String = GetIFCFile()

			If ls_IFCPath <> String.Empty Then
				Dim la_EraseHelpObjects As Boolean = True
				Dim la_Create3D As Boolean = True
				Dim la_CreateBlocks As Boolean = True

				' The transaction is opened only after a file was chosen, so cancelling the dialog
				' leaves the drawing untouched.
				lo_Transaction = lo_Doc.TransactionManager.StartTransaction()

				Dim la_SymbolDWGName As String = "HMK01BIM"
				Dim la_SearchPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\Symbols\HMap\")
				Dim la_FileColl As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(la_SearchPath,
					Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, la_SymbolDWGName & ".dwg")
				Dim la_SymbolDWGFile As String = ""
				If Not la_FileColl Is Nothing AndAlso la_FileColl.Count > 0 Then
					la_SymbolDWGFile = la_FileColl(0)
				End If
				la_SymbolDWGFile = ""

				Call TORTERIO_IFC.Import(lo_Doc, lo_Transaction, ls_IFCPath,
						la_EraseHelpObjects, la_CreateBlocks, False, "TORTERIO_", "", la_Create3D, False, la_SymbolDWGFile)

				' If the import throws, this commit is skipped and the Finally block disposes an
				' uncommitted transaction, which discards the partial import.
				lo_Transaction.Commit()
			End If
		Catch ex As System.Exception
			If MsgBox("Es ist ein Fehler beim Importieren aufgetreten!" & vbNewLine &
					  "Möchten Sie den Fortschritt speichern?" & vbNewLine &
					  vbNewLine & ex.ToString(), vbYesNo + vbCritical) = vbYes Then
			End If
		Finally
			If lo_Transaction IsNot Nothing Then
				lo_Transaction.Dispose()
				lo_Transaction = Nothing
			End If
			If lo_DocLock IsNot Nothing Then lo_DocLock.Dispose()
		End Try

		' This runs after the Try block, so logged errors are shown whether the import succeeded,
		' failed or was cancelled.
		If TORTERIOMessaging.MessagesErrOccured(la_MsgID) Then
			Call TORTERIOMessaging.MessagesShow(la_MsgID, TORTERIOMessaging.MsgTypes.msgtDEBUG_ALL, Nothing, False, False)
		End If

	End Sub

	<CommandMethod("TORTERIO_IFCExport")>
	Sub TORTERIO_IFCExport()
		Dim la_MsgID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.msgtDEBUG_ALL)
		Dim lo_Doc As Document = Application.DocumentManager.MdiActiveDocument
		Dim lo_Transaction As Transaction = Nothing
		Dim lo_DocLock As DocumentLock = Nothing

		Try
			Dim ls_IFCPath As String = "C:\ProgrammeTORTERIO\Export\3D_Test.ifc"
			If ls_IFCPath <> String.Empty Then

				' Export uses the same commit-then-dispose pattern as import, so a failing export
				' leaves no changes in the drawing.
				lo_Transaction = lo_Doc.TransactionManager.StartTransaction()

				Call IFCExport.Export(lo_Doc, lo_Transaction, ls_IFCPath)
				lo_Transaction.Commit()
			End If

		Catch ex As System.Exception
			MsgBox("Es ist ein Fehler beim Exportieren aufgetreten!" & vbNewLine &
						  vbNewLine & ex.ToString(), vbYesNo + vbCritical)
		Finally
			If lo_Transaction IsNot Nothing Then
				lo_Transaction.Dispose()
				lo_Transaction = Nothing
			End If
			If lo_DocLock IsNot Nothing Then lo_DocLock.Dispose()
		End Try

		If TORTERIOMessaging.MessagesErrOccured(la_MsgID) Then
			Call TORTERIOMessaging.MessagesShow(la_MsgID, TORTERIOMessaging.MsgTypes.msgtDEBUG_ALL, Nothing, False, False)
		End If
	End Sub

	''' <summary>
	''' Returns the chosen path, or an empty string when the dialog is cancelled or throws. Callers
	''' treat the empty string as "do nothing".
	''' </summary>
	Private Function GetIFCFile() As String
		GetIFCFile = ""
		Dim Openfile As System.Windows.Forms.OpenFileDialog = Nothing
		Try
			Openfile = New System.Windows.Forms.OpenFileDialog
			Openfile.Filter = "IFC files (*.ifc)|*.ifc"
			' The last chosen file is preselected and is also used as the starting folder.
			Openfile.FileName = My.Settings.IFCFile
			Openfile.InitialDirectory = My.Settings.IFCFile
			If Openfile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
				GetIFCFile = Openfile.FileName
				' Saving right away means the next call starts from this file even if the import
				' later fails.
				My.Settings.IFCFile = GetIFCFile
				My.Settings.Save()
			Else
				GetIFCFile = ""
			End If
		Catch ex As System.Exception

		Finally
			If Openfile IsNot Nothing Then Openfile.Dispose()
		End Try

		Return GetIFCFile

	End Function

	Private Sub Test(ifcFile As String)
	End Sub


End Class
