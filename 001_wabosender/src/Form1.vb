' A Windows Forms console that watches an inbox folder tree (pending, processing, errors, temp,
' processed) under a root path supplied by the web service, lists the .zip packages of three of
' those folders, and drives a ProcessService over them. File-system watchers refresh a list
' whenever its folder changes, and a change in pending also tries to start a run. A timer starts a
' run whenever the pending or processing list has items. Service events pass through Invoke into a
' newest-first log. A fatal event stops the timer and runs a recovery that moves temp and
' processing packages back to pending. The Start and Stop button states act as the running flag.
Imports System.IO
Imports System.Windows.Forms.Application
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.Text
Imports Cytenor.Application
Imports System.Reflection
Imports System.Diagnostics
Imports System.Security.Principal
Imports wa_bo_sender.util
Imports wa_bo_sender.Servicios

Public Class Form1

	''' <summary>
	''' Values are used directly as ImageIndex for list items, so they select images by position in
	''' the list views' image list.
	''' </summary>
	Public Enum Imagen As Integer
		Paquete = 0
      Errado = 1
      Pendiente = 2
	End Enum

   ''' <summary>
   ''' Both delegates exist so service events can call UpdateText and Pause on the form's thread
   ''' through Invoke.
   ''' </summary>
   Public Delegate Sub UpddateText(ByVal msg As String, ByVal isError As Boolean)
   Public Delegate Sub StopSystem(ByVal msg As String)

   ''' <summary>
   ''' BlnInRecovery makes StartRecovery non-reentrant and makes Timer1_Tick skip. BlnPause blocks
   ''' StartProcess until a recovery ends with every move succeeding.
   ''' </summary>
   Protected BlnInRecovery As Boolean
   Protected BlnPause As Boolean
	Protected DbManager As eSFA.Data.DBManager
	Protected ObjErr As ErrorService
   ''' <summary>
   ''' Holds the whole log text, newest entry first. UiLog always shows a full copy of it.
   ''' </summary>
   Protected StrBuff As StringBuilder
	Protected ErrorFolder As String
   ''' <summary>
   ''' Inbox root from the web service. Folder names are appended with no separator, so the code
   ''' relies on it ending in one, e.g. "C:\inbox\" &amp; "pending".
   ''' </summary>
   Protected Path As String
   Protected PendingFolder As String
   Protected ProcessedFolder As String
	Protected ProcessingFolder As String
	Protected TempFolder As String
	Protected T1 As Date
	Protected WsEsfaMobile As New ws_esfa_mobile.ws_esfa_mobile3_8
	Protected WithEvents ObjProcessService As Servicios.ProcessService

	Public Sub New()

		' Folder names are set before anything else because Path-based calls later in the
		' constructor build paths from them.
		PendingFolder = "pending"
		ProcessingFolder = "processing"
		ErrorFolder = "errors"
		ProcessedFolder = "processed"
		TempFolder = "temp"
      BlnPause = False
      BlnInRecovery = False
      StrBuff = New StringBuilder
      InitializeComponent()
      DbManager = New eSFA.Data.DBManager
      ObjErr = New ErrorService(DbManager)
      ' If any step in this block throws, only the message reaches UiLog, and the steps after it,
      ' including creation of ObjProcessService, do not run.
      Try
         ' Path must be fetched before Initialize and FillListView, which both build folder paths
         ' from it.
         Path = WsEsfaMobile.get_inbox_path
         Initialize()
         FillListView(Me.UiErrors, ErrorFolder, Imagen.Errado)
         FillListView(Me.UiOutstanding, PendingFolder, Imagen.Pendiente)
         FillListView(Me.UiInProcess, ProcessingFolder, Imagen.Paquete)
         Me.UiStart.Enabled = True
         Me.UiStop.Enabled = False
         ' The service receives full folder paths ending in "\" plus the EliminarDup setting as
         ' text. A missing setting makes ToString throw, which the Catch below reports.
         ObjProcessService = New ProcessService(Path & ProcessedFolder & "\", _
                                           Path & ErrorFolder & "\", _
                                           Path & ProcessingFolder & "\", _
                                           Path & PendingFolder & "\", _
                                           Path & TempFolder & "\", _
                                           ConfigurationManager.AppSettings("EliminarDup").ToString)
      Catch ex As Exception
         Me.UiLog.Text = Me.UiLog.Text.Insert(0, ex.Message & vbCrLf)
      End Try

   End Sub

   ''' <summary>
   ''' Reports failure through its return value instead of throwing, so StartRecovery can count
   ''' failures and keep going.
   ''' </summary>
   Private Function DeleteFile(ByVal fullName As String) As Boolean
      Try
         File.Delete(fullName)
         Return True
      Catch ex As Exception
         UpdateText(" Error al Eliminar Archivo " & ex.Message, True)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Any existing target is deleted first because File.Move throws when the target already exists.
   ''' A failure is logged and returned as False.
   ''' </summary>
   Private Function EnquecueFile(ByVal sourceFullName As String, ByVal targetFullName As String) As Boolean
      Try
         If File.Exists(targetFullName) Then
            File.Delete(targetFullName)
         End If
         File.Move(sourceFullName, targetFullName)
         Return True
      Catch ex As Exception
			UpdateText("Error al mover archivo " & ex.Message, True)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Logged as an error, so the message is also stored through ObjErr.
   ''' </summary>
   Private Sub ErrorFile(ByVal msg As String) Handles ObjProcessService.ErrorFile
      Invoke(New UpddateText(AddressOf Me.UpdateText), New Object() {msg, True})
   End Sub

   ''' <summary>
   ''' Pause stops the timer and starts recovery on the form's thread.
   ''' </summary>
   Private Sub FatalError(ByVal msg As String) Handles ObjProcessService.FatalError
      Invoke(New StopSystem(AddressOf Me.Pause), New Object() {msg})
   End Sub

	''' <summary>
	''' Renames every .bkz in the folder to .zip, then rebuilds the list from the .zip files with
	''' columns for name, size, creation, write and access times. Replace drops every ".zip" in the
	''' name, so "a.zip.zip" shows as "a".
	''' </summary>
	Private Sub FillListView(ByRef listView As ListView, ByVal folder As String, ByVal image As Imagen)
		Dim fileInf As FileInfo
		Dim dirInfo As DirectoryInfo = New DirectoryInfo(Path & folder)
		listView.View = View.Details
		listView.FullRowSelect = True
		listView.BeginUpdate()
		listView.Items.Clear()
		For Each fileInf In dirInfo.GetFiles("*.bkz")
			' Renaming raises the watcher's Renamed event, which calls this method again. MoveTo
			' throws if a .zip of the same base name already exists.
			fileInf.MoveTo(IO.Path.ChangeExtension(fileInf.FullName, ".zip"))
		Next
      For Each fileInf In dirInfo.GetFiles("*.zip")
			Dim item As ListViewItem = New ListViewItem(fileInf.Name.Replace(".zip", ""), 0)
			item.SubItems.Add(Convert.ToString(fileInf.Length))
			item.SubItems.Add(Convert.ToString(fileInf.CreationTime))
			item.SubItems.Add(Convert.ToString(fileInf.LastWriteTime))
			item.SubItems.Add(Convert.ToString(fileInf.LastAccessTime))
			item.ImageIndex = image
         listView.Items.Add(item)
      Next
      listView.EndUpdate()
   End Sub

   Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

   End Sub

   ''' <summary>
   ''' Any exception while checking the role is treated as not being an administrator.
   ''' </summary>
   Public Function IsUserAdministrator() As Boolean
      Dim isAdmin As Boolean
      Try
         Dim user As WindowsIdentity = WindowsIdentity.GetCurrent()
         Dim principal As WindowsPrincipal = New WindowsPrincipal(user)
         isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator)
      Catch ex As UnauthorizedAccessException
			isAdmin = False
		Catch ex As Exception
			isAdmin = False
		End Try
      Return isAdmin
   End Function

   Public Event UnhandledException As UnhandledExceptionEventHandler
   ''' <summary>
   ''' Registered in Form1_Load for the current AppDomain. Any unhandled exception there ends the
   ''' application.
   ''' </summary>
   Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
		Application.[Exit]()
   End Sub

   Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

      Dim conStrs As String()
      ' The timer stays off until the single-instance check passes, so a second copy never starts
      ' a run before it exits.
      Timer1.Enabled = False

      If ProccessCheck.Procces.IsAlreadyRunning(Process.GetCurrentProcess()) Then
         MessageBox.Show("La aplicacion ya esta siendo ejecutada", _
          "eSFA Cytenor", MessageBoxButtons.OK, _
          MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
			Application.[Exit]()
         Exit Sub
      End If

      Me.Text = "Cytenor Data Sender " + Assembly.GetEntryAssembly().GetName().Version.ToString

      Timer1.Enabled = True

      ' The setting must have at least three ";"-separated parts. For
      ' "Server=a;Database=b;User=c", the information panel shows "Server=a User=c".
      conStrs = ConfigurationManager.AppSettings("ConnectionString").Split(";"c)

      UiInformation.Text = " Cytenor Data Sender " + Assembly.GetEntryAssembly().GetName().Version.ToString + vbCrLf
      UiInformation.Text &= " Proceso Iniciado: " & Convert.ToString(Now) & vbCrLf
      UiInformation.Text &= " Repositorio en : " & Me.WsEsfaMobile.Url & vbCrLf
      UiInformation.Text &= " Observando el Directorio: " & Path & vbCrLf
      UiInformation.Text &= " Conectado a: " & conStrs(0) & " " & conStrs(2) & vbCrLf
      ' Passed as an error, so the startup line is also stored through ObjErr.
      UpdateText(" Proceso Iniciado", True)

      Timer1.Enabled = True

		Dim currentDomain As AppDomain = AppDomain.CurrentDomain
      AddHandler currentDomain.UnhandledException, AddressOf MyHandler

   End Sub

   Private Sub fsw_error_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles UiErrorFileSystemWatcher.Changed, UiErrorFileSystemWatcher.Created, UiErrorFileSystemWatcher.Deleted, UiErrorFileSystemWatcher.Renamed
      FillListView(Me.UiErrors, ErrorFolder, Imagen.Errado)
   End Sub

   ''' <summary>
   ''' StartProcess ignores the call while a run is active or the form is paused, so repeated
   ''' watcher events during a run do nothing.
   ''' </summary>
   Private Sub fsw_pending_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles UiPendingFileSystemWatcher.Changed, UiPendingFileSystemWatcher.Created, UiPendingFileSystemWatcher.Deleted, UiPendingFileSystemWatcher.Renamed
      Try
         FillListView(Me.UiOutstanding, PendingFolder, Imagen.Pendiente)
         StartProcess()
      Catch ex As Exception
         UpdateText("Error:   " & ex.Message, True)
         util.Helper.RegistrarError("Error:   " & ex.Message, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, DbManager)
      End Try
   End Sub

   ''' <summary>
   ''' Renaming .bkz to .zip in pending raises the pending watcher, which refreshes the list and
   ''' tries to start a run.
   ''' </summary>
   Private Sub fsw_pending_BKZ_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles UIPendingBKZWatcher.Changed, UIPendingBKZWatcher.Created, UIPendingBKZWatcher.Deleted, UIPendingBKZWatcher.Renamed
      Try

			Dim dirInfo As DirectoryInfo = New DirectoryInfo(Path & PendingFolder)
			For Each fileInf As FileInfo In dirInfo.GetFiles("*.bkz")
				fileInf.MoveTo(IO.Path.ChangeExtension(fileInf.FullName, ".zip"))
			Next

      Catch ex As Exception
         UpdateText("Error:   " & ex.Message, True)
         util.Helper.RegistrarError("Error:   " & ex.Message, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, DbManager)
      End Try
   End Sub

   Private Sub ProcessingChanged(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles UiProcessingFileSystemWatcher.Changed, UiProcessingFileSystemWatcher.Created, UiProcessingFileSystemWatcher.Deleted, UiProcessingFileSystemWatcher.Renamed
      FillListView(Me.UiInProcess, ProcessingFolder, Imagen.Paquete)
   End Sub

   ''' <summary>
   ''' Uses literal folder names rather than the fields. They match the values set in the
   ''' constructor.
   ''' </summary>
   Private Sub Initialize()
      UiErrorFileSystemWatcher.Path = Path & "errors"
      UiPendingFileSystemWatcher.Path = Path & "pending"
      UiProcessingFileSystemWatcher.Path = Path & "processing"
      UIPendingBKZWatcher.Path = Path & "pending"
   End Sub

   ''' <summary>
   ''' Exceptions escaping the message loop are shown and recorded with a new DBManager, since the
   ''' form's own may not exist.
   ''' </summary>
   Public Shared Sub Main()
      Try
         EnableVisualStyles()
			Application.Run(New Form1)
		Catch ex As Exception
         MessageBox.Show("Error no capturado: " & ex.Message & vbCrLf & ex.StackTrace, "Contar palabras en ficheros", _
                  MessageBoxButtons.OK, MessageBoxIcon.Warning)
         util.Helper.RegistrarError("Error no capturado: " & ex.Message & vbCrLf & ex.StackTrace, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, New eSFA.Data.DBManager)
      End Try
   End Sub

   ''' <summary>
   ''' The fatal message is logged without being stored as an error. Recovery then either clears
   ''' BlnPause and re-enables the timer or leaves the form paused.
   ''' </summary>
   Private Sub Pause(ByVal msg As String)
      UpdateText(msg, False)
      Timer1.Enabled = False
      BlnPause = True
      UiStart.Enabled = True
      StartRecovery()
   End Sub

   Private Sub processed_file(ByVal msg As String) Handles ObjProcessService.ProcessedFile
      Invoke(New UpddateText(AddressOf Me.UpdateText), New Object() {msg, False})
   End Sub

   Private Sub ProcessingFile(ByVal msg As String) Handles ObjProcessService.ProcessingFile
      Invoke(New UpddateText(AddressOf Me.UpdateText), New Object() {msg, False})
   End Sub

   ''' <summary>
   ''' Runs only when Start is enabled and Stop disabled. DoEvents lets the new button states
   ''' repaint before the synchronous StarProcess call.
   ''' </summary>
   Private Sub StartProcess()
      Try
         If BlnPause Then
            UpdateText("imposible iniciar el proceso en este momento", True)
            Exit Sub
         End If

         If UiStart.Enabled = True And UiStop.Enabled = False Then
            UiStart.Enabled = False
            UiStop.Enabled = True
            Application.DoEvents()
            ObjProcessService.StarProcess(DbManager)
            ' If Stop was pressed during the run, Stop is already disabled, so only Start is
            ' re-enabled. Otherwise both buttons return to idle.
            If UiStop.Enabled = True Then
               UiStart.Enabled = True
               UiStop.Enabled = False
            Else
               UiStart.Enabled = True
            End If
         End If

      Catch ex As Exception
         MessageBox.Show(ex.Message)
         util.Helper.RegistrarError("Error al iniciar proceso principal", System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, DbManager)
      End Try
   End Sub

   ''' <summary>
   ''' Skipped while a recovery is running or a run is active (Start disabled). The first pass moves
   ''' each temp .zip to pending, first removing a same-named copy from processing. The second pass
   ''' runs only if every first-pass step succeeded and moves every processing .zip to pending.
   ''' </summary>
   Private Sub StartRecovery()
      Dim dirInfo As DirectoryInfo
      Dim FileInf As FileInfo
      Dim blnSuccess As Boolean

      If BlnInRecovery Then Exit Sub
      If Not (UiStart.Enabled) Then Exit Sub

      UpdateText("Proceso de Recuperacion iniciado", False)
      BlnInRecovery = True
      Application.DoEvents()

      dirInfo = New DirectoryInfo(Path & TempFolder)

      blnSuccess = True

      For Each FileInf In dirInfo.GetFiles("*.zip")

         If File.Exists(Path & ProcessingFolder & "\" & FileInf.Name) Then
            If DeleteFile(Path & ProcessingFolder & "\" & FileInf.Name) Then
               If EnquecueFile(FileInf.FullName, Path & PendingFolder & "\" & FileInf.Name) Then
                  ' After a successful move the source is gone. File.Delete does not throw for a
                  ' missing file, so this normally returns True.
                  If Not (DeleteFile(FileInf.FullName)) Then
                     blnSuccess = False
                  End If
               Else : blnSuccess = False
               End If
            Else : blnSuccess = False
            End If
         Else
            If EnquecueFile(FileInf.FullName, Path & PendingFolder & "\" & FileInf.Name) Then
               If Not (DeleteFile(FileInf.FullName)) Then
                  blnSuccess = False
               End If
            Else
               blnSuccess = False
            End If
         End If

      Next

      If blnSuccess Then

         dirInfo = New DirectoryInfo(Path & ProcessingFolder)
         For Each FileInf In dirInfo.GetFiles("*.zip")
            If EnquecueFile(FileInf.FullName, Path & PendingFolder & "\" & FileInf.Name) Then
               If Not (DeleteFile(FileInf.FullName)) Then
                  blnSuccess = False
               End If
            Else
               blnSuccess = False
            End If
         Next
      End If
      ' A single failed step leaves BlnPause True and the timer off, and no completion message is
      ' logged. A later manual recovery must succeed before runs resume.
      BlnPause = Not blnSuccess
      Timer1.Enabled = blnSuccess
      BlnInRecovery = False

      If blnSuccess Then UpdateText("Proceso de recuperación Finalizado", False)

   End Sub

   ''' <summary>
   ''' Both branches call StartProcess. A run starts when Start is enabled and either the processing
   ''' list or the pending list has items.
   ''' </summary>
   Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
      If BlnInRecovery Then
         Exit Sub
      End If

      If UiStart.Enabled = True And UiInProcess.Items.Count > 0 Then
         StartProcess()
      ElseIf UiStart.Enabled = True AndAlso UiOutstanding.Items.Count > 0 Then
         StartProcess()
      End If
   End Sub

	Private Sub tsb_recovery_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UiRecovery.Click
		StartRecovery()
	End Sub

   Private Sub tsb_start_click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UiStart.Click
      StartProcess()
   End Sub

   Private Sub tsb_stop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UiStop.Click
      ' Only disables Stop. StartProcess sees this after the current run ends and leaves Stop off.
      UiStop.Enabled = False
      UpdateText("El programa para su ejecucion en la proxima corrida", False)
   End Sub

   Private Sub tsl_resend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UiResend.Click
      Try
         Dim Item As ListViewItem
         With Me.UiErrors
            For Each Item In .Items
               If Item.Checked Then
                  'Mover Archivo de Error a Pendientes
                  If File.Exists(Path & ErrorFolder & "\" & Item.SubItems(0).Text & ".zip") Then
                     ' Moving into pending raises the pending watcher, which refreshes the list
                     ' and starts processing. File.Move throws if the target exists, and any
                     ' failure ends the loop and is logged.
                     File.Move(Path & ErrorFolder & "\" & Item.SubItems(0).Text & ".zip", Path & PendingFolder & "\" & Item.SubItems(0).Text & ".zip")
                  End If
               End If
            Next
         End With
      Catch ex As Exception
         UpdateText("Error al mover archivo " & ex.Message, True)
      End Try
   End Sub

	Private Sub UpdateText(ByVal msg As String, ByVal isError As Boolean)
		' Prefixes a timestamp so stored errors carry it too.
		msg = Convert.ToString(Now()) & " : " & msg & vbCrLf
		StrBuff.Insert(0, msg)
		' Past 32767 characters, the tail is cut by the new message's length, so the buffer stays
		' near the limit. For example, 32760 + 20 = 32780 is over the limit, and removing 20 gives
		' 32760. The cut can split an old line.
		If StrBuff.Length > 32767 Then
			StrBuff.Remove(StrBuff.Length - msg.Length, msg.Length)
		End If
		UiLog.Text = StrBuff.ToString
		If isError Then ObjErr.AddNewError(msg)
	End Sub

	Private Sub Form1_FormClosing1(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

	End Sub

End Class
