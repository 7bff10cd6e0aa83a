Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.ServiceProcess
Imports System.Threading

Imports Dalrenix

''' <summary>
''' Servicio de Windows que realiza la función monitoreo por minuto
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class GE_TDF_Svc_Trnsp
    Inherits System.ServiceProcess.ServiceBase

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    Const _FLT As String = "*.txt"
    Const _F_BAK As String = "BAK"
    Const _F_IN As String = "IN"
    Const _F_OUT As String = "Salida"
    Const _F_TMP As String = "ZTmp"

    Private _ArchCfg As String

    Private _ArchZip As String
    Private _BD As String
    Private _FldrBas As String
    Private _FldrBak As String
    Private _FldrOut As String
    Private _FldrTmp As String
    Private _FSW As FileSystemWatcher
    Private _Min As String

    Private _LArch As List(Of String)

    Private _Pmts() As String

    Private _SrvWeb As String
    Private _SkpArchCmb As Boolean = False
    Private ReadOnly _LckArchCmb As New Object

    'UserService reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Agregue el punto de entrada principal del proceso
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GE_TDF_Svc_Trnsp()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' NOTA: El Diseñador de componentes requiere el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de componentes.  
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'GE_TDF_Svc_Trnsp
        '
        Me.ServiceName = "GE_TDF_Svc_Trnsp"
        Me.CanPauseAndContinue = True

    End Sub

    Protected Overrides Sub OnStart(ByVal args As String())
        ' Agregue el código aquí para iniciar el servicio. Cargara los parámetros de configuración
        Cfg_Crg(_ArchCfg)
        ' {1} puts a line break before the base folder.
        Msg_Log(String.Format("TDF Servicio Iniciado. {1}Parámetros: {0}", _FldrBas, vbCrLf), EventLogEntryType.Information)
        ' The batch below holds the flag, as one started by the watcher does.
        _SkpArchCmb = True
        _FSW.EnableRaisingEvents = True
        ' Sends files that arrived while the service was stopped.
        Env_Pro()
    End Sub
    Protected Overrides Sub OnStop()
        ' Agregue el código aquí para realizar cualquier anulación necesaria para detener el servicio.
        _FSW.EnableRaisingEvents = False
        Msg_Log("TDF Servicio Detenido", EventLogEntryType.Information)
    End Sub
    Protected Overrides Sub OnPause()
        MyBase.OnPause()
        _FSW.EnableRaisingEvents = False
        Msg_Log("TDF Servicio Pausa", EventLogEntryType.Information)
    End Sub
    Protected Overrides Sub OnContinue()
        MyBase.OnContinue()

        ' Reloads Cfg.xml so BD, Srv and the folders used by Env_Pro pick up changes. The
        ' watcher keeps the folder set in the constructor.
        Cfg_Crg(_ArchCfg)
        _FSW.EnableRaisingEvents = True
        Msg_Log("TDF Servicio Continuando", EventLogEntryType.Information)
        ' Sends files that arrived during the pause, unless a batch still holds the flag.
        SyncLock _LckArchCmb
            If _SkpArchCmb Then Exit Sub
            _SkpArchCmb = True
        End SyncLock
        Try
            Env_Pro()
        Catch
            _SkpArchCmb = False
            Throw
        End Try
    End Sub


    Public Sub New()
        MyBase.New()
        Dim Ierr As Exception = Nothing
        'Prepara objeto para el manejo de eventos
        InitializeComponent()
        ' The event source is registered only once. Creating it needs administrative rights.
        If Not EventLog.SourceExists("GE_TDF_Svc_Trnsp") Then
            EventLog.CreateEventSource("GE_TDF_Svc_Trnsp", "GE_TDF_Svc_TrnspLog")
        End If
        EventLog.Source = "GE_TDF_Svc_Trnsp" : EventLog.Log = "GE_TDF_Svc_TrnspLog"

        'Obtiene parámetros de sistema locales, la ruta no la obtiene del archivo
        _ArchCfg = Path.Combine(My.Application.Info.DirectoryPath, "Cfg.xml")
        ' The folders below depend on FldrBas, so the configuration must be loaded first.
        Cfg_Crg(_ArchCfg)

        'Crear carpetas si no existen
        _FldrBak = Fldr_Chk(Path.Combine(_FldrBas, _F_BAK), Ierr)
        _FldrOut = Fldr_Chk(Path.Combine(_FldrBas, _F_OUT), Ierr)
        _FldrTmp = Fldr_Chk(Path.Combine(_FldrBas, _F_TMP), Ierr)

        'Prepara monitoreo de creacion de archivos por minuto
        _FSW = New FileSystemWatcher()
        _FSW.Path = _FldrOut
        ' LastWrite is not watched, so rewriting an existing file raises no event. New files
        ' raise Created through FileName.
        _FSW.NotifyFilter = (NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.Attributes)
        _FSW.Filter = _FLT
        Msg_Log(String.Format("Iniciando monitoreo de {0}", _FldrOut), EventLogEntryType.Information)
        AddHandler _FSW.Changed, New FileSystemEventHandler(AddressOf FW_ArchCmb)
        AddHandler _FSW.Created, New FileSystemEventHandler(AddressOf FW_ArchCmb)
        AddHandler _FSW.Deleted, New FileSystemEventHandler(AddressOf FW_ArchCmb)
        AddHandler _FSW.Renamed, New RenamedEventHandler(AddressOf FW_ArchRenom)

    End Sub

    Private Sub FW_ArchCmb(ByVal source As Object, ByVal e As FileSystemEventArgs)
        ' Only one batch runs at a time. The flag stays set until the upload completes, Env_Pro
        ' finds nothing to send or throws, or the event is not a send, so events raised meanwhile
        ' are dropped.
        SyncLock _LckArchCmb
            If _SkpArchCmb Then
                Exit Sub
            Else
                _SkpArchCmb = True
            End If
        End SyncLock

        'Apagamos el monitoreo de archivos
        _FSW.EnableRaisingEvents = False
        Msg_Log(String.Format("Apagando monitoreo de {0}", _FldrOut), EventLogEntryType.Information)
        ' The watcher is off during this pause, so files that land together are collected in
        ' one batch and writers get time to finish.
        Thread.Sleep(5000)

        Msg_Log(String.Format("Archivo cambiado {0}", e.FullPath), EventLogEntryType.Information)

        ' Only Changed and Created start a send. Deleted turns monitoring back on at once, and
        ' renames go to FW_ArchRenom, which does nothing.
        Select Case e.ChangeType
            Case WatcherChangeTypes.Changed, WatcherChangeTypes.Created
                Try
                    Msg_Log("Iniciando envio", EventLogEntryType.Information)
                    ' On success the flag and watcher are reset later in
                    ' WebClt_UploadFileCompleted, because the upload runs asynchronously.
                    Env_Pro()
                Catch ex As Exception
                    Msg_Log(ex.Message, EventLogEntryType.Error, "FW_ArchCmb")

                    'Encendemos el monitoreo de archivos
                    _SkpArchCmb = False
                    _FSW.EnableRaisingEvents = True
                    Msg_Log(String.Format("Iniciando monitoreo de {0}", _FldrOut), EventLogEntryType.Information)
                End Try
            Case Else
                'Encendemos el monitoreo de archivos
                _SkpArchCmb = False
                _FSW.EnableRaisingEvents = True
        End Select
    End Sub
    Private Sub FW_ArchRenom(ByVal source As Object, ByVal e As RenamedEventArgs)
    End Sub
    ''' <summary>
    ''' Borra archivos sin guardar respaldo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Archs_Brr(ByVal NomArchs() As String)
        For I = 0 To NomArchs.Length - 1
            ' A file already gone is ignored, so deleting the same list twice does not fail. Any
            ' other error stops the loop, and the remaining files are not deleted.
            Try
                My.Computer.FileSystem.DeleteFile(NomArchs(I))
            Catch eFNF As IO.FileNotFoundException
            End Try
        Next
    End Sub
    Private Sub Arch_Env(ByVal NomArch As String)
        Dim SrvW As New WebClient
        ' The Srv setting is joined as text, so it must end in "/" for Handler.ashx to become
        ' the last path segment.
        Dim uploadWebAddress As New Uri(_SrvWeb + "Handler.ashx")

        Msg_Log(String.Format("Enviando {0} a {1}.", NomArch, uploadWebAddress.AbsoluteUri), EventLogEntryType.Information)
        AddHandler SrvW.UploadProgressChanged, AddressOf WebClt_UploadProgressChanged
        AddHandler SrvW.UploadFileCompleted, AddressOf WebClt_UploadFileCompleted

        ' Sends the Windows identity the service runs under.
        SrvW.UseDefaultCredentials = True
        SrvW.UploadFileAsync(uploadWebAddress, "POST", NomArch)
    End Sub
    ''' <summary>
    ''' Mueve un archivo a la carpeta de respaldos
    ''' </summary>
    ''' <param name="Arch"></param>
    ''' <remarks></remarks>
    Private Sub Arch_Mov(ByVal Arch As String, ByVal FldrDst As String)
        Dim NomArch, ArchNvo As String
        NomArch = My.Computer.FileSystem.GetName(Arch)
        ArchNvo = My.Computer.FileSystem.CombinePath(FldrDst, NomArch)
        ' A missing source is skipped. MoveFile without overwrite throws if the destination
        ' name already exists.
        If File.Exists(Arch) Then
            'Movemos el archivo a la carpeta destino
            My.Computer.FileSystem.MoveFile(Arch, ArchNvo)
        End If
    End Sub

    Private Sub WebClt_DownloadStringCompleted(ByVal sender As Object, _
         ByVal e As System.Net.DownloadStringCompletedEventArgs)
        If Not (e.Error Is Nothing) Then
            Msg_Log(String.Format("Error: {0}", e.Error.Message), EventLogEntryType.Error, "WebClt_DownloadStringCompleted")
        End If

    End Sub
    Private Sub WebClt_UploadProgressChanged(ByVal sender As Object, _
        ByVal e As UploadProgressChangedEventArgs)
        Msg_Log(String.Format("Completado {0}%", e.ProgressPercentage), EventLogEntryType.Information)
    End Sub
    Private Sub WebClt_UploadFileCompleted(ByVal sender As Object, _
         ByVal e As UploadFileCompletedEventArgs)
        If e.Cancelled Then
            Msg_Log("Cancelado")
        End If
        If Not (e.Error Is Nothing) Then
            Msg_Log(String.Format("Error: {0}", e.Error.Message), EventLogEntryType.Error, "WebClt_UploadFileCompleted")

            'Si hay un error borramos el archivo zipeado
            Archs_Brr(New String() {Path.Combine(_FldrTmp, _ArchZip)})
        Else
            Msg_Log(String.Format("{0} enviado.", _ArchZip), EventLogEntryType.Information)
            Try
                'Borramos archivos fuente
                Msg_Log("Borran archivos ya comprimidos", System.Diagnostics.EventLogEntryType.Information)
                ' _LArch holds the ZTmp paths of the files just zipped. They are removed only
                ' after the server accepted the archive.
                Archs_Brr(_LArch.ToArray)

                'Movemos el archivo al directorio de respaldo ya que esta trabajando con names originales sin espacios
                Msg_Log("Mover a la carpeta de respaldo", System.Diagnostics.EventLogEntryType.Information)
                ' The sent archive is kept in BAK as the backup.
                Arch_Mov(My.Computer.FileSystem.CombinePath(_FldrTmp, _ArchZip), _FldrBak)
            Catch ex As Exception
                Msg_Log(String.Format("Error: {0}", ex.Message), EventLogEntryType.Error, "WebClt_UploadFileCompleted2")
            End Try
        End If

        'Encendemos el monitoreo de archivos
        _SkpArchCmb = False
        ' Runs whether the upload succeeded or failed, so monitoring resumes either way.
        _FSW.EnableRaisingEvents = True
        Msg_Log(String.Format("Encendiendo monitoreo de {0}", _FldrOut), EventLogEntryType.Information)

        'Dejamos la aplicacion en el estado original
        Msg_Log("Fin Envio", EventLogEntryType.Information)
    End Sub

    Private Sub Env_Pro()
        Dim I As Integer = 0
        Dim FldrIn, FldrTmp As String

        Dim Ierr As Exception = Nothing

        Dim NomArchZip As String = ""
        Dim NomArchZipC As String = ""
        Dim DatFile As Dalrenix.MgrZip = New Dalrenix.MgrZip()

        FldrIn = Fldr_Chk(Path.Combine(_FldrBas, _F_OUT), Ierr)
        If Ierr IsNot Nothing Then
            Msg_Log(Ierr.Message, EventLogEntryType.Error)
        End If
        FldrTmp = Fldr_Chk(Path.Combine(_FldrBas, _F_TMP), Ierr)
        If Ierr IsNot Nothing Then
            Msg_Log(Ierr.Message, EventLogEntryType.Error)
        End If

        ' Prepara un archivo temporal para mover al destino
        _LArch = New List(Of String)
        Msg_Log(String.Format("Moviendo archivos a {0}", FldrTmp), EventLogEntryType.Information)
        ' Everything is moved out of Salida first, so files written during compression wait
        ' for the next batch. A name still in ZTmp from a failed upload waits until that file is sent.
        For Each Arch In My.Computer.FileSystem.GetFiles(FldrIn, FileIO.SearchOption.SearchTopLevelOnly, _FLT)
            If Not File.Exists(Path.Combine(FldrTmp, Path.GetFileName(Arch))) Then Arch_Mov(Arch, FldrTmp)
        Next

        Msg_Log("Armando nombre archivo Zip", System.Diagnostics.EventLogEntryType.Information)
        ' The name is the BD setting, "_Env_", then the time, for example BD "X" gives
        ' "X_Env_yyyyMMdd_HHmmss.zip" with those fields filled in.
        NomArchZip = String.Format("{0}_Env_{1:yyyyMMdd_HHmmss}.zip", _BD, Now())
        NomArchZipC = Path.Combine(FldrTmp, NomArchZip)
        'Comprimimos archivos en destino
        Msg_Log(String.Format("Preparando archivos de {0}", FldrTmp), EventLogEntryType.Information)
        ' Lists ZTmp, not Salida, so sources left from a failed upload are included again.
        For Each Arch In My.Computer.FileSystem.GetFiles(FldrTmp, FileIO.SearchOption.SearchTopLevelOnly, _FLT)
            _LArch.Add(Arch)
            I += 1
        Next

        If I = 0 Then
            Msg_Log("Nada que enviar", EventLogEntryType.Information)
            ' No upload starts, so WebClt_UploadFileCompleted will not turn monitoring back on.
            _SkpArchCmb = False
            _FSW.EnableRaisingEvents = True
        Else
            Msg_Log(String.Format("Comprimiendo archivos en {0}...", FldrTmp), EventLogEntryType.Information)
            DatFile.Archs_Zip(_LArch.ToArray, NomArchZipC, False)

            Msg_Log(String.Format("Intentado enviar {0}", NomArchZip), EventLogEntryType.Information)
            ' Kept in a field for the completion handler, which relies on only one upload
            ' being in flight.
            _ArchZip = NomArchZip
            ' Returns before the upload ends. Deletion and backup happen in
            ' WebClt_UploadFileCompleted.
            Arch_Env(NomArchZipC) 'Esto es asincrono
        End If
    End Sub
    ''' <summary>
    ''' Recupera archivo de configuración
    ''' </summary>
    Private Sub Cfg_Crg(ByVal ArchCfg As String)
        Msg_Log("Recuperando configuración")
        ' Without the file, the values loaded earlier are kept.
        If Not File.Exists(ArchCfg) Then
            Msg_Log(String.Format("No se encuentra archivo de configuración {0}", ArchCfg))
            Exit Sub
        End If

        Dim xmldoc As New XmlDocument()
        Dim xndCfg As XmlNodeList
        Dim nsmr As XmlNamespaceManager
        nsmr = New XmlNamespaceManager(xmldoc.NameTable)
        xmldoc.Load(ArchCfg) 'Cargamos el XML

        ' Only the first Cfg node is read. A missing FldrBas, BD or Srv attribute gives
        ' Nothing, and InnerText then throws.
        xndCfg = xmldoc.SelectNodes("/Cfgs/Cfg", nsmr)
        'Cargando las configuraciones de TDF
        _FldrBas = xndCfg(0).Attributes("FldrBas").InnerText
        _BD = xndCfg(0).Attributes("BD").InnerText
        _SrvWeb = xndCfg(0).Attributes("Srv").InnerText
    End Sub
    ''' <summary>
    ''' Chequea si existe el directorio
    ''' </summary>
    ''' <param name="Fldr"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Creates the folder when absent. On failure it returns "" and passes the exception back
    ''' through Ierr.
    ''' </remarks>
    Private Function Fldr_Chk(ByVal Fldr As String, ByRef Ierr As System.Exception) As String
        If Directory.Exists(Fldr) = True Then
            Return Fldr
        ElseIf Directory.Exists(Fldr) = False Then
            Try
                Directory.CreateDirectory(Fldr)
                Return Fldr
            Catch ex As Exception
                Ierr = ex
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' NomPro is written after a blank line so the failing routine is easy to find in the
    ''' entry.
    ''' </summary>
    Private Overloads Sub Msg_Log(ByVal Msg As String, Optional ByVal Tip As EventLogEntryType = EventLogEntryType.Information, Optional ByVal NomPro As String = "")
        'Método que se usa para el manejo de eventos
        Me.EventLog.WriteEntry(Msg & vbCrLf & vbCrLf & NomPro, Tip)
    End Sub


End Class
