' Manages the Seg_Modulo table of application modules, together with the version checks, file
' moves and menu setup tied to those modules. Callers set Col.Modulo_Id first, and ListKey then
' loads that module's row into _Cols through Record_Load. The Control_Version family builds on
' this. It compares each file in an incoming Assembly table with the server versions in
' Seg_Modulo_File or Seg_Modulo_File_Sucursal and writes the outcome into those rows. It also logs
' each machine's versions and checks demo expiry. When operations are pending, it adds missing
' menus and options from the same DataSet and grants them to role 1 and its users. Query methods
' share _Data, _Eof and _MsgError: each successful listing replaces _Data with its result, and
' failures leave their reason in _MsgError, usually also sent to Save_Msg. Two listings read SQL
' Server Agent job history from msdb instead of module tables.
Imports WELVAVEX
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports System.IO

Namespace WELVAVEX.Seguridad
    Public Class TSegModulo
        Inherits TManagerTable

#Region "   Definiciones    "
        ''' <summary>
        ''' Current module record. Record_Load fills it from the first row of a listing. ListKey,
        ''' Remove, Seg_Modulo_Verificar_Demo and the version checks read Modulo_Id from it, so that
        ''' id must be set before those calls. Listings that load no single record call Initialize
        ''' on it.
        ''' </summary>
        Private _Cols As New TRegSegModulo
#End Region

#Region "   Inicializacion de la clase  "
        Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub
#End Region

#Region "   Propiedades "
        ''' <summary>
        ''' Setting this swaps the whole instance, so the record assigned here is the one that
        ''' Insert, Remove, ListKey and the version checks read and fill afterwards.
        ''' </summary>
        Public Property Col() As TRegSegModulo
            Get
                Return _Cols
            End Get
            Set(ByVal value As TRegSegModulo)
                _Cols = value
            End Set
        End Property
#End Region

#Region "   Metodos Generador"
        ''' <summary>
        ''' Adds one module with an id taken from GetNext_Identity rather than from Col.Modulo_Id,
        ''' which is left unchanged, so Col does not tell the caller the new id. On failure the
        ''' message goes to Save_Msg and _MsgError, and the result is False.
        ''' </summary>
        Public Overrides Function Insert() As Boolean
            Try
                Dim pQuery As New TInsert(_Transaccion.Conexion)

                pQuery.Table = "Seg_Modulo"
                ' GetNext_Identity runs its MAX query before the insert is executed. If it throws,
                ' the Catch below logs the message and returns False without inserting anything.
                pQuery.Into("Modulo_Id", New TValue(GetNext_Identity))
                pQuery.Into("Modulo_Nombre", New TValue(_Cols.Nombre))
                pQuery.Into("Modulo_Major", New TValue(_Cols.Major))
                pQuery.Into("Modulo_Minor", New TValue(_Cols.Minor))
                pQuery.Into("Modulo_Release", New TValue(_Cols.Release))
                pQuery.Into("Modulo_Build", New TValue(_Cols.Build))
                pQuery.Into("Modulo_Versiones_Atras", New TValue(_Cols.Versiones_Atras))
                pQuery.Into("Modulo_AssemblyName", New TValue(_Cols.AssemblyName))
                pQuery.Into("Modulo_Fec_Actualizacion", New TValue(Now))

                If pQuery.Execute() Then
                    Return True
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "Insert")
                    _MsgError = pQuery.MSG_Error
                    Insert = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Insert = False
            End Try
        End Function

        ''' <summary>
        ''' Writes back only the versions-behind value for each row in the first table of _Data,
        ''' matching the row's Id column to Modulo_Id, so those rows need columns named Id and
        ''' Atras. It stops at the first failed update and returns False; rows already updated in
        ''' the loop are not undone here. An empty table updates nothing and returns True.
        ''' </summary>
        Public Overrides Function Modify() As Boolean
            Try
                Dim pQuery As New TUpdate(_Transaccion.Conexion)

                For Each pRow As DataRow In _Data.Tables(0).Rows
                    ' The builder is reused across rows, so Clear drops the previous row's SET and
                    ' WHERE parts before the new ones are added.
                    pQuery.Clear()
                    pQuery.Table = "Seg_Modulo"
                    pQuery.SetValue("Modulo_Versiones_Atras", New TValue(pRow("Atras")))
                    pQuery.SetValue("Modulo_Fec_Actualizacion", New TValue(Now))
                    pQuery.Where(New TField("Modulo_Id"), , New TValue(pRow("Id")))
                    If pQuery.Execute() = False Then
                        Save_Msg(Me, pQuery.MSG_Error, "Modify")
                        _MsgError = pQuery.MSG_Error
                        Return False
                    End If
                Next

                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Deletes the single module whose id is in Col.Modulo_Id; the record held in _Cols keeps
        ''' its values.
        ''' </summary>
        Public Overrides Function Remove() As Boolean
            Try
                Dim pQuery As New TDelete(_Transaccion.Conexion)

                pQuery.Table = "Seg_Modulo"
                pQuery.Where(New TField("Modulo_Id"), , New TValue(_Cols.Modulo_Id))

                If pQuery.Execute() Then
                    Return True
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "Remove")
                    _MsgError = pQuery.MSG_Error
                    Remove = False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Remove = False
            End Try
        End Function

        ''' <summary>
        ''' Looks up the module whose id is in Col.Modulo_Id. On a hit it replaces _Data with the
        ''' result and copies the row into _Cols through Record_Load, so every column Record_Load
        ''' reads must be selected here. With no row it sets _Eof, resets _Cols and returns False,
        ''' which makes the Control_Version methods return Nothing.
        ''' </summary>
        Public Overrides Function ListKey() As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Modulo_Id"))
                pQuery.Selected(New TField("A", "Modulo_Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Major"))
                pQuery.Selected(New TField("A", "Modulo_Minor"))
                pQuery.Selected(New TField("A", "Modulo_Release"))
                pQuery.Selected(New TField("A", "Modulo_Build"))
                pQuery.Selected(New TField("A", "Modulo_Versiones_Atras"))
                pQuery.Selected(New TField("A", "Modulo_AssemblyName"))
                pQuery.From(New TFrom("Seg_Modulo", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(_Cols.Modulo_Id))
                If pQuery.Open() Then
                    ' Record_Load indexes row 0 directly, so it is reached only when at least one
                    ' row came back.
                    If pQuery.RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(pQuery.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "ListKey")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Lists one row per SQL Server Agent job: its latest history entry, with category, step,
        ''' start time, duration, status and message, ordered by category and then job name. An
        ''' empty result still returns True with _Eof set, and _Cols is reset because no single
        ''' record is loaded.
        ''' </summary>
        Public Function ListaJob() As Boolean
            Try
                Dim pQuery As New TExecute(_Transaccion.Conexion)
                ' Run_date and Run_time hold integers shaped yyyymmdd and hhmmss. For example,
                ' Run_time 93005 is padded to '0000093005', and its right six characters '093005'
                ' are cut into '09:30:05' before being joined to the date and converted.
                ' Run_Duration 125 becomes '000125' and then '00:01:25'. Status values other than
                ' 0 to 3 give a null status name. The = All subquery keeps, for each job, only the
                ' history row with the highest instance_id.
                pQuery.StringSql = "  Select  J.Job_id ID, " & _
                                   "          J.Name Job_Name, " & _
                                   "          C.Name Category_Name, " & _
                                   "          H.Instance_id, " & _
                                   "         H.Step_id, " & _
                                   "         H.Step_Name, " & _
                                   "         Convert(Datetime,Convert(Varchar(10),H.Run_date) + ' ' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),1,2) + ':' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),3,2) + ':' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),5,2)) Fecha_Ultimo_Inicio, " & _
                                   "          Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),1,2) + ':' + Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),3,2) + ':' + Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),5,2) Duracion, " & _
                                   "          H.Run_Status, " & _
                                   "         Case h.Run_Status " & _
                                   "             When 0 then 'Fallo' " & _
                                   "              When 1 then 'Éxito' " & _
                                   "              When 2 then 'Reintento' " & _
                                   "              When 3 then 'Cancelado' " & _
                                   "          End Run_Status_Name, " & _
                                   "         H.Message, " & _
                                   "         H.Server " & _
                                   " From    msdb.dbo.sysjobhistory H, " & _
                                   "         msdb.dbo.sysjobs J, " & _
                                   "         msdb.dbo.syscategories C " & _
                                   " Where   H.Job_id = J.Job_id " & _
                                   " and     J.Category_id = C.Category_id " & _
                                   " and     H.instance_id = All " & _
                                   "         (  " & _
                                   " Select " & _
                                   "             Top 1 Instance_id " & _
                                   "             From        msdb.dbo.sysjobhistory " & _
                                   "             Where       msdb.dbo.sysjobhistory.Job_id = J.Job_id " & _
                                   "              Order by instance_id Desc) " & _
                                   "  Order by C.Name, J.Name"
                ' Unlike ListKey, zero rows is not a failure here: the result is stored, and only
                ' _Eof tells the caller it was empty.
                If pQuery.Execute() Then
                    If pQuery.RowCount > 0 Then
                        _Eof = False
                    Else
                        _Eof = True
                    End If
                    Clear()
                    _Data.Tables.Add(pQuery.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "ListaJob")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Returns every history row of the one job whose id is pJob, newest instance first, with
        ''' the same formatted columns as ListaJob. Single quotes in pJob are doubled so they stay
        ''' inside the quoted literal of the SQL text. Zero rows still returns True with _Eof set.
        ''' </summary>
        Public Function ListajoBDetalle(ByVal pJob As String) As Boolean
            Try
                Dim pQuery As New TExecute(_Transaccion.Conexion)
                pQuery.StringSql = "  Select      J.Job_id, " & _
                                   "                J.Name Job_Name, " & _
                                   "              C.Name Category_Name, " & _
                                   "              H.Instance_id, " & _
                                   "              H.Step_id, " & _
                                   "              H.Step_Name, " & _
                                   "              Convert(Datetime,Convert(Varchar(10),H.Run_date) + ' ' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),1,2) + ':' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),3,2) + ':' + Substring(Right('00000' + Convert(Varchar(6),H.Run_time),6),5,2)) Fecha_Ultimo_Inicio, " & _
                                   "               Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),1,2) + ':' + Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),3,2) + ':' + Substring(Right('000000' + Convert(Varchar(6),H.Run_Duration),6),5,2) Duracion, " & _
                                   "              H.Run_Status, " & _
                                   "              Case h.Run_Status " & _
                                   "                  When 0 then 'Fallo' " & _
                                   "                   When 1 then 'Éxito' " & _
                                   "                   When 2 then 'Reintento' " & _
                                   "                   When 3 then 'Cancelado' " & _
                                   "               End Run_Status_Name, " & _
                                   "              H.Message, " & _
                                   "              H.Server " & _
                                   "  From    msdb.dbo.sysjobhistory H, " & _
                                   "          msdb.dbo.sysjobs J, " & _
                                   "          msdb.dbo.syscategories C " & _
                                   "  Where   H.Job_id = J.Job_id " & _
                                   "  and     J.Category_id = C.Category_id " & _
                                   "  and     J.Job_id='" + Replace(pJob, "'", "''") + "' " & _
                                   "  Order by H.instance_id Desc"
                If pQuery.Execute() Then
                    If pQuery.RowCount > 0 Then
                        _Eof = False
                    Else
                        _Eof = True
                    End If
                    Clear()
                    _Data.Tables.Add(pQuery.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "ListaJob")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Lists all modules with columns aliased to Id, Nombre, Mayor, Menor, Release, Build and
        ''' Atrás; the filter argument is not read. Any row count succeeds, with _Eof set when the
        ''' table is empty. _Cols is reset because no record is loaded.
        ''' </summary>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Modulo_Id", "Id"))
                pQuery.Selected(New TField("A", "Modulo_Nombre", "Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Major", "Mayor"))
                pQuery.Selected(New TField("A", "Modulo_Minor", "Menor"))
                pQuery.Selected(New TField("A", "Modulo_Release", "Release"))
                pQuery.Selected(New TField("A", "Modulo_Build", "Build"))
                pQuery.Selected(New TField("A", "Modulo_Versiones_Atras", "Atrás"))
                pQuery.From(New TFrom("Seg_Modulo", "A", True))

                If pQuery.Open() Then
                    _Eof = pQuery.RowCount <= 0
                    Clear()
                    _Data.Tables.Add(pQuery.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "List")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
#End Region

#Region "   Control de Versiones "
        ''' <summary>
        ''' Checks a client's files against the server versions for the module in Col.Modulo_Id.
        ''' ListKey must find that module first, otherwise the result is Nothing; any exception also
        ''' gives Nothing. pDatos may carry an Assembly table of files, plus Menu and Opciones
        ''' tables used for menu setup.
        ''' </summary>
        Public Function Control_Version(ByVal pMachineName As String, ByVal pDatos As DataSet) As TRegSegVersion
            Try
                Dim pResp As TRegSegVersion = Nothing
                If ListKey() Then
                    pResp = New TRegSegVersion
                    ' Verificar_Version writes the server columns, Operation and Priority into the
                    ' rows of pDatos's own Assembly table. The copy is taken afterwards, so the
                    ' response carries those filled values. Without an Assembly table, Operacion
                    ' keeps whatever a new TRegSegVersion starts with.
                    If pDatos.Tables.Contains("Assembly") Then
                        pResp.Operacion = Verificar_Version(pDatos.Tables("Assembly"), pMachineName)
                        pResp.Datos = New DataSet
                        pResp.Datos.Tables.Add(pDatos.Tables("Assembly").Copy)
                    End If
                    ' The demo check runs after the version check and overrides its outcome. It
                    ' also returns True when the module row cannot be read, so a lookup failure is
                    ' reported as an expired demo.
                    If Seg_Modulo_Verificar_Demo() Then
                        pResp.Operacion = VersionEstado.ModuloDemoExpirado
                    End If
                    ' Menus are added only for OperacionesPendientes. The verification returns
                    ' that state when the first file needing action was missing on the server or
                    ' newer locally, and no file needed a mandatory update. An optional or
                    ' mandatory update, or the demo override, skips the menu step.
                    If pResp.Operacion = VersionEstado.OperacionesPendientes Then
                        Actualizar_Menu(pDatos)
                    End If
                End If

                Return pResp
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same flow as Control_Version, but versions come from Seg_Modulo_File_Sucursal through
        ''' Verificar_Version_Sucursal, filtered by pEmp_Id and pSuc_id.
        ''' </summary>
        Public Function Control_Version_Sucursal(ByVal pMachineName As String, ByVal pDatos As DataSet, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As TRegSegVersion
            Try
                Dim pResp As TRegSegVersion = Nothing
                If ListKey() Then
                    pResp = New TRegSegVersion
                    If pDatos.Tables.Contains("Assembly") Then
                        pResp.Operacion = Verificar_Version_Sucursal(pDatos.Tables("Assembly"), pMachineName, pEmp_Id, pSuc_id)
                        pResp.Datos = New DataSet
                        pResp.Datos.Tables.Add(pDatos.Tables("Assembly").Copy)
                    End If
                    If Seg_Modulo_Verificar_Demo() Then
                        pResp.Operacion = VersionEstado.ModuloDemoExpirado
                    End If
                    If pResp.Operacion = VersionEstado.OperacionesPendientes Then
                        Actualizar_Menu(pDatos)
                    End If
                End If

                Return pResp
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same as Control_Version, except that pending operations go through
        ''' Actualizar_Menu_Con_Id. The Menu and Opciones tables must therefore supply explicit Id
        ''' and IdPadre values instead of parent names.
        ''' </summary>
        Public Function Control_Version_Con_Id(ByVal pMachineName As String, ByVal pDatos As DataSet) As TRegSegVersion
            Try
                Dim pResp As TRegSegVersion = Nothing
                If ListKey() Then
                    pResp = New TRegSegVersion
                    If pDatos.Tables.Contains("Assembly") Then
                        pResp.Operacion = Verificar_Version(pDatos.Tables("Assembly"), pMachineName)
                        pResp.Datos = New DataSet
                        pResp.Datos.Tables.Add(pDatos.Tables("Assembly").Copy)
                    End If
                    If Seg_Modulo_Verificar_Demo() Then
                        pResp.Operacion = VersionEstado.ModuloDemoExpirado
                    End If
                    If pResp.Operacion = VersionEstado.OperacionesPendientes Then
                        Actualizar_Menu_Con_Id(pDatos)
                    End If
                End If

                Return pResp
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Combines the branch lookup of Control_Version_Sucursal with the explicit-id menu setup
        ''' of Control_Version_Con_Id.
        ''' </summary>
        Public Function Control_Version_Sucursal_Con_Id(ByVal pMachineName As String, ByVal pDatos As DataSet, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As TRegSegVersion
            Try
                Dim pResp As TRegSegVersion = Nothing
                If ListKey() Then
                    pResp = New TRegSegVersion
                    If pDatos.Tables.Contains("Assembly") Then
                        pResp.Operacion = Verificar_Version_Sucursal(pDatos.Tables("Assembly"), pMachineName, pEmp_Id, pSuc_id)
                        pResp.Datos = New DataSet
                        pResp.Datos.Tables.Add(pDatos.Tables("Assembly").Copy)
                    End If
                    If Seg_Modulo_Verificar_Demo() Then
                        pResp.Operacion = VersionEstado.ModuloDemoExpirado
                    End If
                    If pResp.Operacion = VersionEstado.OperacionesPendientes Then
                        Actualizar_Menu_Con_Id(pDatos)
                    End If
                End If

                Return pResp
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns True when the module in Col.Modulo_Id must be treated as blocked: its demo flag
        ''' is set and its demo date has passed, the row does not exist, or the query fails. Each of
        ''' these cases leaves a reason in _MsgError. A module whose demo flag is false falls
        ''' through to the end and gets the Boolean default, False.
        ''' </summary>
        Public Function Seg_Modulo_Verificar_Demo() As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Modulo_Nombre", "Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Demo", "Demo"))
                pQuery.Selected(New TField("A", "Modulo_Fecha_Demo", "Fecha"))
                pQuery.From(New TFrom("Seg_Modulo", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(_Cols.Modulo_Id))
                If pQuery.Open() Then
                    If pQuery.RowCount > 0 Then
                        ' A null Demo or Fecha cannot be converted here, so it ends in the Catch,
                        ' which also reports the module as blocked.
                        If pQuery.Data.Rows(0).Item("Demo") Then
                            ' Fecha is compared with the current moment, not the current day: a
                            ' demo dated today at 18:00 is still valid at 17:59 and expired at
                            ' 18:01.
                            If pQuery.Data.Rows(0).Item("Fecha") < Now Then
                                _MsgError = "La versión Demo del Módulo " & pQuery.Data.Rows(0).Item("Nombre") & " ha expirado"
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    Else
                        _MsgError = "El modulo no existe"
                        Return True
                    End If
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "Seg_Modulo_Verificar_Demo")
                    _MsgError = pQuery.MSG_Error
                    Return True
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return True
            End Try
        End Function


        ''' <summary>
        ''' Moves the uploaded file pArchivo from the Aplicaciones folder under pRutaFisica into its
        ''' subfolder pAplicacion. It creates that subfolder if needed and replaces any file of the
        ''' same name there. A missing source file still returns True once the folder exists.
        ''' Exceptions are logged and give False, without setting _MsgError.
        ''' </summary>
        Public Function Verificar_Upload(ByVal pAplicacion As String, ByVal pArchivo As String, ByVal pRutaFisica As String) As Boolean
            Verificar_Upload = False
            Try
                Dim pDir As String
                With My.Computer.FileSystem
                    ' The trailing separator makes pDir a folder path, and GetFullPath resolves
                    ' any relative parts of pRutaFisica before the containment checks.
                    pDir = Path.GetFullPath(pRutaFisica & "\Aplicaciones\")
                    Dim pCarpeta As String = Path.GetFullPath(Path.Combine(pDir, pAplicacion))
                    Dim pOrigen As String = Path.GetFullPath(Path.Combine(pDir, pArchivo))
                    Dim pDestino As String = Path.GetFullPath(Path.Combine(pCarpeta, pArchivo))
                    ' All three resolved paths are checked, because pAplicacion and pArchivo are
                    ' combined independently and either one, for example through a '..' segment,
                    ' could lead outside Aplicaciones. In that case nothing on disk is touched and
                    ' the result is False.
                    If Not (Ruta_Dentro_De(pDir, pCarpeta) AndAlso Ruta_Dentro_De(pDir, pOrigen) AndAlso Ruta_Dentro_De(pDir, pDestino)) Then
                        Return False
                    End If
                    If Not .DirectoryExists(pCarpeta) Then .CreateDirectory(pCarpeta)
                    If .FileExists(pOrigen) Then
                        ' MoveFile without the overwrite flag fails when the target exists, so the
                        ' older copy at the destination is deleted first.
                        If .FileExists(pDestino) Then .DeleteFile(pDestino)
                        .MoveFile(pOrigen, pDestino)
                    End If
                End With
                Verificar_Upload = True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
            End Try
        End Function

        '   Coloca la versión de los archivos con respecto a una sucursal
        Public Function Actualizar_Version_Sucursal(ByVal pModulo_id As Integer, ByVal pEmp_Id As Integer, ByVal pSuc_id As Integer) As Boolean
            ' Rebuilds the branch file list for one module. The old rows for pModulo_id, pEmp_Id
            ' and pSuc_id are deleted, then each Seg_Modulo_File row of the module is copied in
            ' with Versiones_Atras reset to 0. If the module has no file rows, the deletion has
            ' still happened and the result is False. A failed insert stops the loop with the
            ' earlier copies already written.
            Try
                Dim pQuery As New TDelete(_Transaccion.Conexion)

                pQuery.Table = "Seg_Modulo_File_Sucursal"
                pQuery.Where(New TField("Modulo_Id"), , New TValue(pModulo_id))
                pQuery.Where(New TField("Emp_Id"), , New TValue(pEmp_Id))
                pQuery.Where(New TField("Suc_id"), , New TValue(pSuc_id))
                If pQuery.Execute() Then
                    ' Detalle replaces _Data with the module's file rows, so whatever listing
                    ' _Data held before is lost after this call.
                    If Detalle(pModulo_id) Then
                        For Each pRow As DataRow In _Data.Tables(0).Rows
                            ' A fresh insert builder per row keeps values from the previous row
                            ' from carrying over.
                            Dim pIns As New TInsert(_Transaccion.Conexion)
                            pIns.Table = "Seg_Modulo_File_Sucursal"
                            pIns.Into("Emp_id", New TValue(pEmp_Id))
                            pIns.Into("Suc_Id", New TValue(pSuc_id))
                            pIns.Into("Modulo_Id", New TValue(pRow.Item("Modulo_Id")))
                            pIns.Into("Modulo_Nombre", New TValue(pRow.Item("Modulo_Nombre")))
                            pIns.Into("Modulo_Major", New TValue(pRow.Item("Modulo_Major")))
                            pIns.Into("Modulo_Minor", New TValue(pRow.Item("Modulo_Minor")))
                            pIns.Into("Modulo_Release", New TValue(pRow.Item("Modulo_Release")))
                            pIns.Into("Modulo_Build", New TValue(pRow.Item("Modulo_Build")))
                            pIns.Into("Modulo_Versiones_Atras", New TValue(0))
                            pIns.Into("Modulo_Fec_Actualizacion", New TValue(Now))
                            If Not pIns.Execute Then
                                Save_Msg(Me, pIns.MSG_Error, "Actualizar_Version_Sucursal")
                                _MsgError = pIns.MSG_Error
                                Return False
                            End If
                        Next
                        Return True
                    Else
                        _MsgError = "No hay Datos"
                        Return False
                    End If
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "Actualizar_Version_Sucursal")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Records the version in _Cols for the file named _Cols.Nombre of module _Cols.Modulo_Id
        ''' in Seg_Modulo_File. It tries an update first, and if that matched no row it inserts one
        ''' with Versiones_Atras 0. An update that does match leaves the existing Versiones_Atras as
        ''' it was.
        ''' </summary>
        Public Function Actualizar_Version() As Boolean
            Try
                Dim pUpd As New TUpdate(_Transaccion.Conexion)
                pUpd.Table = "Seg_Modulo_File"
                pUpd.SetValue("Modulo_Major", New TValue(_Cols.Major))
                pUpd.SetValue("Modulo_Minor", New TValue(_Cols.Minor))
                pUpd.SetValue("Modulo_Release", New TValue(_Cols.Release))
                pUpd.SetValue("Modulo_Build", New TValue(_Cols.Build))
                pUpd.SetValue("Modulo_Fec_Actualizacion", New TValue(Now))
                pUpd.Where(New TField("Modulo_Id"), , New TValue(_Cols.Modulo_Id))
                pUpd.Where(New TField("Modulo_Nombre"), , New TValue(_Cols.Nombre))

                If pUpd.Execute Then
                    ' RowAfected 0 means the module and file pair is new, which is what turns this
                    ' update into an insert.
                    If pUpd.RowAfected > 0 Then
                        Return True
                    Else
                        Dim pInsert As New TInsert(_Transaccion.Conexion)

                        pInsert.Table = "Seg_Modulo_File"
                        pInsert.Into("Modulo_Id", New TValue(_Cols.Modulo_Id))
                        pInsert.Into("Modulo_Nombre", New TValue(_Cols.Nombre))
                        pInsert.Into("Modulo_Major", New TValue(_Cols.Major))
                        pInsert.Into("Modulo_Minor", New TValue(_Cols.Minor))
                        pInsert.Into("Modulo_Release", New TValue(_Cols.Release))
                        pInsert.Into("Modulo_Build", New TValue(_Cols.Build))
                        pInsert.Into("Modulo_Versiones_Atras", New TValue(0))
                        pInsert.Into("Modulo_Fec_Actualizacion", New TValue(Now))
                        If pInsert.Execute Then
                            Return True
                        Else
                            Save_Msg(Me, pInsert.MSG_Error, "Actualizar_Version")
                            _MsgError = pInsert.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, pUpd.MSG_Error, "Actualizar_Version")
                    _MsgError = pUpd.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function
#End Region

#Region "   Otros Metodos"
        ''' <summary>
        ''' Returns id and name pairs of all modules. An empty table gives an empty list. A failed
        ''' query is rethrown into the Catch, which logs it and returns Nothing instead of a list,
        ''' so callers must check for Nothing.
        ''' </summary>
        Public Function Lista_Combo() As List(Of TRegSegModulo)
            Lista_Combo = New List(Of TRegSegModulo)
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)
                Dim pass As TRegSegModulo
                pQuery.Selected(New TField("A", "Modulo_Id"))
                pQuery.Selected(New TField("A", "Modulo_Nombre"))
                pQuery.From(New TFrom("Seg_Modulo", "A", True))
                If pQuery.Open Then
                    For Each pRow As DataRow In pQuery.Data.Rows
                        pass = New TRegSegModulo
                        pass.Modulo_Id = pRow("Modulo_Id")
                        pass.Nombre = pRow("Modulo_Nombre")
                        Lista_Combo.Add(pass)
                    Next
                    _MsgError = "" : _Cols.Initialize()
                Else
                    Throw New Exception(pQuery.MSG_Error)
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, "Lista_Combo")
                _MsgError = ex.Message
                Return Nothing
            End Try
        End Function
#End Region

#Region "   Metodos Protegidos  "
        ''' <summary>
        ''' Copies the first row of _Data's first table into _Cols. It indexes row 0 directly, so
        ''' call it only after a listing that returned at least one row with every column read here,
        ''' as ListKey does.
        ''' </summary>
        Protected Overrides Sub Record_Load()
            _Cols.Initialize()
            With _Data.Tables(0).Rows(0)
                _Cols.Modulo_Id = .Item("Modulo_Id")
                _Cols.Nombre = .Item("Modulo_Nombre")
                _Cols.Major = .Item("Modulo_Major")
                _Cols.Minor = .Item("Modulo_Minor")
                _Cols.Release = .Item("Modulo_Release")
                _Cols.Build = .Item("Modulo_Build")
                _Cols.Versiones_Atras = .Item("Modulo_Versiones_Atras")
                _Cols.AssemblyName = .Item("Modulo_AssemblyName")
            End With
        End Sub

        ''' <summary>
        ''' The next id is MAX+1, so 7 becomes 8. An empty table yields 1; a failed query throws with
        ''' the query's error.
        ''' </summary>
        Protected Overrides Function GetNext_Identity() As Long
            ' Insert calls this inside its Try, so the exception raised below on a failed query is
            ' logged there and makes Insert return False.
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            pQuery.Selected(New TMax(New TField("A", "Modulo_id"), "Maximo"))
            pQuery.From(New TFrom("Seg_Modulo", "A", True))
            If pQuery.Open Then
                ' MAX over an empty table still returns one row holding NULL, which is why row 0
                ' exists here and the DBNull test is what yields 1.
                If IsDBNull(pQuery.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return pQuery.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(pQuery.MSG_Error)
            End If
        End Function

#End Region

#Region "   Metodos Privados    "
        ''' <summary>
        ''' Loads every Seg_Modulo_File row of pModulo_Id into _Data, replacing what it held,
        ''' without calling Record_Load. _Cols therefore keeps its values on success and is reset
        ''' when there are no rows.
        ''' </summary>
        Private Function Detalle(ByVal pModulo_Id As Integer) As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Modulo_Id"))
                pQuery.Selected(New TField("A", "Modulo_Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Major"))
                pQuery.Selected(New TField("A", "Modulo_Minor"))
                pQuery.Selected(New TField("A", "Modulo_Release"))
                pQuery.Selected(New TField("A", "Modulo_Build"))
                pQuery.Selected(New TField("A", "Modulo_Versiones_Atras"))

                pQuery.From(New TFrom("Seg_Modulo_File", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(pModulo_Id))
                If pQuery.Open() Then
                    If pQuery.RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(pQuery.Data)
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, pQuery.MSG_Error, "Detalle")
                    _MsgError = pQuery.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Decides, file by file, what the client must do with each row of the Assembly table, and
        ''' returns one overall state. Each row is looked up in Seg_Modulo_File_Sucursal by pEmp_id,
        ''' pSuc_id, the current module id and the row's File value. The server version is written
        ''' into the row and compared with the row's local version. Rows whose lookup query fails
        ''' are skipped and left untouched.
        ''' </summary>
        Private Function Verificar_Version_Sucursal(ByVal pDatos As DataTable, ByVal pMachineName As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer) As VersionEstado
            ' The state starts at VersionDesactualizada and accumulates as rows are checked.
            ' ObligatorioActualizarVersion always overwrites it, while ActualizarVersion and
            ' OperacionesPendientes are set only from the starting value. The result is therefore
            ' mandatory if any file is out of range, otherwise whichever of the other two came
            ' first. It stays at the starting value when no row needs action or the table is
            ' empty.
            Dim pResp As VersionEstado = VersionEstado.VersionDesactualizada
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            For Each pRow As DataRow In pDatos.Rows
                ' One builder serves all rows, and Clear drops the previous row's selection and
                ' filters.
                pQuery.Clear()
                pQuery.Selected(New TField("A", "Modulo_Nombre", "Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Major", "Mayor"))
                pQuery.Selected(New TField("A", "Modulo_Minor", "Menor"))
                pQuery.Selected(New TField("A", "Modulo_Release", "Release"))
                pQuery.Selected(New TField("A", "Modulo_Build", "Build"))
                pQuery.Selected(New TField("A", "Modulo_Versiones_Atras", "Atrás"))
                pQuery.From(New TFrom("Seg_Modulo_File_Sucursal", "A", True))
                pQuery.Where(New TField("A", "Emp_Id"), , New TValue(pEmp_id))
                pQuery.Where(New TField("A", "Suc_id"), , New TValue(pSuc_id))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(_Cols.Modulo_Id))
                pQuery.Where(New TField("A", "Modulo_Nombre"), , New TValue(pRow("File")))
                If pQuery.Open() Then
                    ' Server_Directory and URL are set for every row whose lookup succeeded,
                    ' whether or not the file exists on the server. The directory is the trimmed
                    ' module name with hyphens and spaces removed, so 'Modulo - Ventas' becomes
                    ' 'ModuloVentas'.
                    pRow("Server_Directory") = _Cols.Nombre.Trim.Replace("-", "").Replace(" ", "")
                    pRow("URL") = ""
                    If pQuery.RowCount > 0 Then
                        Dim pSer As DataRow = pQuery.Data.Rows(0)
                        pRow("MajorServer") = pSer("Mayor")
                        pRow("MinorServer") = pSer("Menor")
                        pRow("ReleaseServer") = pSer("Release")
                        pRow("BuildServer") = pSer("Build")
                        '   Realizar la Comparación o puntuación de la Versión
                        Dim pNumLocal As Double = Genere_Numero(pRow("MajorLocal"), pRow("MinorLocal"), pRow("ReleaseLocal"), pRow("BuildLocal"))
                        ' pNumLocal is the packed local version that Actualizar_maquina stores for
                        ' this machine. pNumServer is used only for the size of the difference.
                        Dim pNumServer As Double = Genere_Numero(pSer("Mayor"), pSer("Menor"), pSer("Release"), pSer("Build"))
                        ' The packed numbers overlap once a part passes 999 (1.0.1.1500 packs above 1.0.2.0),
                        ' so the sign comes from the versions themselves.
                        Dim pDif As Double = Math.Sign(New Version(pSer("Mayor"), pSer("Menor"), pSer("Release"), pSer("Build")).CompareTo( _
                            New Version(pRow("MajorLocal"), pRow("MinorLocal"), pRow("ReleaseLocal"), pRow("BuildLocal")))) * Math.Max(Math.Abs(pNumServer - pNumLocal), 1)
                        pRow("Priority") = TipoOperacionPrioridad.Ninguna
                        If pDif = 0 Then
                            pRow("Operation") = TipoOperacionFile.sinCambios
                        ElseIf pDif > 0 Then
                            pRow("Operation") = TipoOperacionFile.actualizar
                            If Math.Abs(pDif) <= _Cols.Versiones_Atras Then  '   Rango de Actualización
                                pRow("Priority") = TipoOperacionPrioridad.Ninguna
                                If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.ActualizarVersion
                            Else
                                pRow("Priority") = TipoOperacionPrioridad.Alta
                                pResp = VersionEstado.ObligatorioActualizarVersion
                            End If
                        ElseIf pDif < 0 Then
                            ' A server version older than the local one marks the file for removal
                            ' at high priority.
                            pRow("Operation") = TipoOperacionFile.eliminar
                            pRow("Priority") = TipoOperacionPrioridad.Alta
                            If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.OperacionesPendientes
                        End If
                        '   Actualizar Maquina
                        Actualizar_maquina(pRow("File"), pNumLocal, pMachineName)
                    Else
                        ' A file listed by the client but absent on the server is marked for
                        ' removal and never reaches Actualizar_maquina, so no machine history is
                        ' written for it.
                        If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.OperacionesPendientes
                        pRow("Operation") = TipoOperacionFile.eliminar
                        pRow("Priority") = TipoOperacionPrioridad.Alta
                    End If
                End If
            Next

            Return pResp
        End Function

        ''' <summary>
        ''' Tells whether pRuta is pBase itself or lies below it, ignoring case. Both paths are
        ''' expected to be already resolved by Path.GetFullPath. The separator appended to the base
        ''' stops a sibling with a longer name from matching: a path under AplicacionesOld fails,
        ''' because Aplicaciones followed by the separator is not its prefix.
        ''' </summary>
        Private Function Ruta_Dentro_De(ByVal pBase As String, ByVal pRuta As String) As Boolean
            Dim pRaiz As String = pBase
            If Not pRaiz.EndsWith(Path.DirectorySeparatorChar.ToString()) Then pRaiz &= Path.DirectorySeparatorChar
            Return pRuta.StartsWith(pRaiz, StringComparison.OrdinalIgnoreCase) OrElse _
                   String.Equals(pRuta.TrimEnd(Path.DirectorySeparatorChar), pRaiz.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Genere_Numero(ByVal pMajor As Integer, ByVal pMinor As Integer, ByVal pRelease As Integer, ByVal pBuild As Integer) As Double
            Return pMajor * 1000000000.0 + pMinor * 1000000.0 + pRelease * 1000.0 + pBuild
        End Function

#Region "   Generadores de Menu     "
        ''' <summary>
        ''' Gives the next Menu_Id within one module as its MAX plus 1: menus 1 to 4 give 5, and a
        ''' module without menus gives 1. A failed query throws, and since Insertar_Menu and
        ''' Verificar_Menu have no Catch, the exception travels up to the Control_Version method
        ''' that started the menu update.
        ''' </summary>
        Private Function Generar_Siguiente_Menu_Id(ByVal pModulo_Id As Integer) As Long
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            pQuery.Selected(New TMax(New TField("A", "Menu_Id"), "Maximo"))
            pQuery.From(New TFrom("Seg_Menu", "A", True))
            pQuery.Where(New TField("Modulo_Id"), , New TValue(pModulo_Id))
            If pQuery.Open Then
                If IsDBNull(pQuery.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return pQuery.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(pQuery.MSG_Error)
            End If
        End Function

        ''' <summary>
        ''' Uses the same MAX plus 1 rule, counted per module and menu, so options are numbered from
        ''' 1 under each menu.
        ''' </summary>
        Private Function Generar_Siguiente_Menu_Opcion_Id(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As Long
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            pQuery.Selected(New TMax(New TField("A", "Opcion_Id"), "Maximo"))
            pQuery.From(New TFrom("Seg_Menu_Opciones", "A", True))
            pQuery.Where(New TField("Modulo_Id"), , New TValue(pModulo_Id))
            pQuery.Where(New TField("Menu_Id"), , New TValue(pMenu_Id))
            If pQuery.Open Then
                If IsDBNull(pQuery.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return pQuery.Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                Throw New Exception(pQuery.MSG_Error)
            End If
        End Function

        ''' <summary>
        ''' Finds the Menu_Id of the menu named pMenu_Nombre in the module. An empty name, a failed
        ''' query or an exception give 0. When no menu has that name, the function reaches its end
        ''' and returns the Integer default, also 0, so callers cannot tell these cases apart.
        ''' </summary>
        Private Function Obtener_Codigo_Padre(ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String) As Integer
            Try
                If pMenu_Nombre <> "" Then
                    Dim pQuery As New TQuery(_Transaccion.Conexion)
                    Dim pId As Integer

                    pQuery.Selected(New TField("A", "Menu_Id"))
                    pQuery.From(New TFrom("Seg_Menu", "A", True))
                    pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(pModulo_Id))
                    pQuery.Where(New TField("A", "Menu_Nombre"), , New TValue(pMenu_Nombre))
                    If pQuery.Open() Then
                        If pQuery.RowCount > 0 Then
                            pId = pQuery.Data.Rows(0).Item("Menu_Id")
                            Return pId
                        End If
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Grants a new option to role 1 and then to each user listed with role 1 in
        ''' Seg_Usuario_x_Rol. The result is True only when the role row and every user row were
        ''' written. No users with that role gives False even though the role row exists. A failed
        ''' role insert reaches the end of the function and returns the Boolean default, False.
        ''' </summary>
        Private Function AsociarMenuOpcionesRolUsuario(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Id As Integer) As Boolean
            Dim pIns As New TInsert(_Transaccion.Conexion)
            pIns.Table = "Seg_Menu_Opciones_x_Rol"
            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
            pIns.Into("Menu_Id", New TValue(pMenu_Id))
            pIns.Into("Opcion_Id", New TValue(pOpcion_Id))
            pIns.Into("Rol_Id", New TValue(1))
            pIns.Into("MOxR_Fec_Actualizacion", New TValue(Now))
            If pIns.Execute() Then
                '   Ahora lo Combierte en Menu x Usuario
                Dim pR As New TQuery(_Transaccion.Conexion)
                pR.Selected(New TField("A", "Usuario_Id"))
                pR.From(New TFrom("Seg_Usuario_x_Rol", "A", True))
                pR.Where(New TField("A", "Rol_Id"), , New TValue(1))
                If pR.Open Then
                    If pR.RowCount > 0 Then
                        For Each pRow As DataRow In pR.Data.Rows
                            ' The same insert builder is reused, so Clear drops the role insert's
                            ' table and values before each user insert. The user rows carry no
                            ' update stamp.
                            pIns.Clear()
                            pIns.Table = "Seg_Menu_Opciones_x_Usuario"
                            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
                            pIns.Into("Menu_Id", New TValue(pMenu_Id))
                            pIns.Into("Opcion_Id", New TValue(pOpcion_Id))
                            pIns.Into("Usuario_Id", New TValue(pRow("Usuario_Id")))
                            If Not pIns.Execute Then Return False
                        Next
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else

            End If
        End Function

        ''' <summary>
        ''' Works like the option grant but for a whole menu: the role 1 row goes to Seg_Menu_x_Rol,
        ''' and users are taken from Seg_Usuario's own Rol_Id column rather than from
        ''' Seg_Usuario_x_Rol.
        ''' </summary>
        Private Function AsociarMenuRolUsuario(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer) As Boolean
            Dim pIns As New TInsert(_Transaccion.Conexion)
            pIns.Table = "Seg_Menu_x_Rol"
            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
            pIns.Into("Menu_Id", New TValue(pMenu_Id))
            pIns.Into("Rol_Id", New TValue(1))
            pIns.Into("MxR_Fec_Actualizacion", New TValue(Now))
            If pIns.Execute() Then
                '   Ahora lo Combierte en Menu x Usuario
                Dim pR As New TQuery(_Transaccion.Conexion)
                pR.Selected(New TField("A", "Usuario_Id"))
                pR.From(New TFrom("Seg_Usuario", "A", True))
                pR.Where(New TField("A", "Rol_Id"), , New TValue(1))
                If pR.Open Then
                    If pR.RowCount > 0 Then
                        For Each pRow As DataRow In pR.Data.Rows
                            pIns.Clear()
                            pIns.Table = "Seg_Menu_x_Usuario"
                            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
                            pIns.Into("Menu_Id", New TValue(pMenu_Id))
                            pIns.Into("Rol_Id", New TValue(1))
                            pIns.Into("Usuario_Id", New TValue(pRow("Usuario_Id")))
                            pIns.Into("MxU_Fec_Actualizacion", New TValue(Now))
                            If Not pIns.Execute Then Return False
                        Next
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else

            End If
        End Function

        ''' <summary>
        ''' Adds a menu with the next free id of its module under pPadre_Id, then grants it to role
        ''' 1 and its users. The parent id is also written as the position and the new id as the
        ''' sort order; URL, search URL and image are left empty. The grant runs only if the insert
        ''' succeeds, and its outcome is not used.
        ''' </summary>
        Private Function Insertar_Menu(ByVal pModulo_Id As Integer, ByVal pPadre_Id As Integer, ByVal pNombre As String, ByVal pNombre_Corto As String) As Boolean
            Dim pId As Integer = Generar_Siguiente_Menu_Id(pModulo_Id)
            Dim pIns As New TInsert(_Transaccion.Conexion)
            pIns.Table = "Seg_Menu"
            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
            pIns.Into("Menu_Id", New TValue(pId))
            pIns.Into("Menu_Padre", New TValue(pPadre_Id))
            pIns.Into("Menu_Posicion", New TValue(pPadre_Id))
            pIns.Into("Menu_Nombre", New TValue(pNombre))
            pIns.Into("Menu_Nombre_Corto", New TValue(pNombre_Corto))
            pIns.Into("Menu_Url", New TValue(""))
            pIns.Into("Menu_Url_Busqueda", New TValue(""))
            pIns.Into("Menu_Imagen", New TValue(""))
            pIns.Into("Menu_Orden", New TValue(pId))
            pIns.Into("Menu_Fec_Actualizacion", New TValue(Now))
            If pIns.Execute() Then
                AsociarMenuRolUsuario(pModulo_Id, pId)
            End If
        End Function

        ''' <summary>
        ''' Performs the same insert and grant as Insertar_Menu, but the id comes from the caller,
        ''' so no MAX lookup is made.
        ''' </summary>
        Private Function Insertar_Menu_Con_Id(ByVal pModulo_Id As Integer, ByVal pPadre_Id As Integer, ByVal pId As Integer, ByVal pNombre As String, ByVal pNombre_Corto As String) As Boolean
            Dim pIns As New TInsert(_Transaccion.Conexion)
            pIns.Table = "Seg_Menu"
            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
            pIns.Into("Menu_Id", New TValue(pId))
            pIns.Into("Menu_Padre", New TValue(pPadre_Id))
            pIns.Into("Menu_Posicion", New TValue(pPadre_Id))
            pIns.Into("Menu_Nombre", New TValue(pNombre))
            pIns.Into("Menu_Nombre_Corto", New TValue(pNombre_Corto))
            pIns.Into("Menu_Url", New TValue(""))
            pIns.Into("Menu_Url_Busqueda", New TValue(""))
            pIns.Into("Menu_Imagen", New TValue(""))
            pIns.Into("Menu_Orden", New TValue(pId))
            pIns.Into("Menu_Fec_Actualizacion", New TValue(Now))
            If pIns.Execute() Then
                AsociarMenuRolUsuario(pModulo_Id, pId)
            End If
        End Function

        ''' <summary>
        ''' A menu counts as existing when its module already has one with that name. Query failures
        ''' and exceptions return False, which makes the callers try to insert it.
        ''' </summary>
        Private Function Existe_Menu(ByVal pModulo_Id As Integer, ByVal pMenu_Nombre As String) As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Menu_Id"))
                pQuery.From(New TFrom("Seg_Menu", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(pModulo_Id))
                pQuery.Where(New TField("A", "Menu_Nombre"), , New TValue(pMenu_Nombre))
                If pQuery.Open() Then
                    Return pQuery.RowCount > 0
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds each menu row whose name is not yet in its module, reading Modulo_Id, Nombre,
        ''' NombrePadre and NombreCorto. The parent is found by name in the database, so it must
        ''' already exist or appear in an earlier row; otherwise Obtener_Codigo_Padre gives 0 and
        ''' the menu goes under parent 0.
        ''' </summary>
        Private Sub Verificar_Menu(ByVal pDt As DataTable)
            For Each pRow As DataRow In pDt.Rows
                If Not Existe_Menu(pRow("Modulo_Id"), pRow("Nombre")) Then
                    Dim pIdP As Integer = Obtener_Codigo_Padre(pRow("Modulo_Id"), pRow("NombrePadre"))
                    Insertar_Menu(pRow("Modulo_Id"), pIdP, pRow("Nombre"), pRow("NombreCorto"))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds missing menus using the Id and IdPadre supplied in each row, so row order does not
        ''' affect parent links; existence is still decided by name.
        ''' </summary>
        Private Sub Verificar_Menu_Con_Id(ByVal pDt As DataTable)
            For Each pRow As DataRow In pDt.Rows
                If Not Existe_Menu(pRow("Modulo_Id"), pRow("Nombre")) Then
                    Insertar_Menu_Con_Id(pRow("Modulo_Id"), pRow("IdPadre"), pRow("Id"), pRow("Nombre"), pRow("NombreCorto"))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds an option under menu pMenu_Id with the next free option id of that menu and an
        ''' empty URL. If the insert succeeded, it grants the option to role 1 and its users.
        ''' </summary>
        Private Function Insertar_Menu_Opcion(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pNombre As String, ByVal pImagen As String, ByVal pValidar As Boolean) As Boolean
            Dim pId As Integer = Generar_Siguiente_Menu_Opcion_Id(pModulo_Id, pMenu_Id)
            Dim pIns As New TInsert(_Transaccion.Conexion)
            pIns.Table = "Seg_Menu_Opciones"
            pIns.Into("Modulo_Id", New TValue(pModulo_Id))
            pIns.Into("Menu_Id", New TValue(pMenu_Id))
            pIns.Into("Opcion_Id", New TValue(pId))
            pIns.Into("Opcion_Nombre", New TValue(pNombre))
            pIns.Into("Opcion_Url", New TValue(""))
            pIns.Into("Opcion_Imagen", New TValue(pImagen))
            pIns.Into("Opcion_Validar", New TValue(pValidar))
            If pIns.Execute() Then
                AsociarMenuOpcionesRolUsuario(pModulo_Id, pMenu_Id, pId)
            End If
        End Function

        ''' <summary>
        ''' An option exists when the same module and menu already have one with that name. Failures
        ''' return False, as in Existe_Menu.
        ''' </summary>
        Private Function Existe_Menu_Opcion(ByVal pModulo_Id As Integer, ByVal pMenu_Id As Integer, ByVal pOpcion_Nombre As String) As Boolean
            Try
                Dim pQuery As New TQuery(_Transaccion.Conexion)

                pQuery.Selected(New TField("A", "Opcion_Id"))
                pQuery.From(New TFrom("Seg_Menu_Opciones", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(pModulo_Id))
                pQuery.Where(New TField("A", "Menu_Id"), , New TValue(pMenu_Id))
                pQuery.Where(New TField("A", "Opcion_Nombre"), , New TValue(pOpcion_Nombre))
                If pQuery.Open() Then
                    Return pQuery.RowCount > 0
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds missing options for the module in _Cols, not for any module id carried in the rows,
        ''' and finds each option's menu by its NombrePadre. Actualizar_Menu runs this after the
        ''' menus, so options can attach to menus added in the same call. An unknown parent name
        ''' gives menu 0.
        ''' </summary>
        Private Sub Verificar_Menu_Opciones(ByVal pDt As DataTable)
            Dim pId As Integer = 0
            For Each pRow As DataRow In pDt.Rows
                pId = Obtener_Codigo_Padre(_Cols.Modulo_Id, pRow("NombrePadre"))
                If Not Existe_Menu_Opcion(_Cols.Modulo_Id, pId, pRow("Nombre")) Then
                    Insertar_Menu_Opcion(_Cols.Modulo_Id, pId, pRow("Nombre"), pRow("Imagen"), pRow("Validar"))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds missing options for the module in _Cols, using each row's IdPadre directly as the
        ''' menu id.
        ''' </summary>
        Private Sub Verificar_Menu_Opciones_Con_Id(ByVal pDt As DataTable)
            For Each pRow As DataRow In pDt.Rows
                If Not Existe_Menu_Opcion(_Cols.Modulo_Id, pRow("IdPadre"), pRow("Nombre")) Then
                    Insertar_Menu_Opcion(_Cols.Modulo_Id, pRow("IdPadre"), pRow("Nombre"), pRow("Imagen"), pRow("Validar"))
                End If
            Next
        End Sub


#End Region

        ''' <summary>
        ''' Applies the Menu table before the Opciones table so that new options can find menus
        ''' added in this pass. A Nothing dataset does nothing. Both tables must be present, because
        ''' a missing one fails inside the loops and the exception reaches the Control_Version
        ''' caller, which returns Nothing.
        ''' </summary>
        Private Sub Actualizar_Menu(ByVal pMenu As DataSet)
            If Not IsNothing(pMenu) Then
                '   Actualizar todo el menu según el Assembluy
                Verificar_Menu(pMenu.Tables("Menu"))
                Verificar_Menu_Opciones(pMenu.Tables("Opciones"))
            End If
        End Sub

        ''' <summary>
        ''' Explicit-id counterpart of Actualizar_Menu, with the same order and the same need for
        ''' both tables.
        ''' </summary>
        Private Sub Actualizar_Menu_Con_Id(ByVal pMenu As DataSet)
            If Not IsNothing(pMenu) Then
                '   Actualizar todo el menu según el Assembluy
                Verificar_Menu_Con_Id(pMenu.Tables("Menu"))
                Verificar_Menu_Opciones_Con_Id(pMenu.Tables("Opciones"))
            End If
        End Sub

        ''' <summary>
        ''' Records the packed local version last reported for each module, machine name and file,
        ''' updating first and inserting when no row matched. VerMaqFile_Inicio is written only by
        ''' the insert, so it keeps the first time the file was seen on that machine, while
        ''' VerMaqFile_Corrido moves forward on each check. Failures of either statement are not
        ''' reported and do not stop the version check.
        ''' </summary>
        Private Sub Actualizar_maquina(ByVal pFile As String, ByVal pVersion As Double, ByVal pMachineName As String)
            Try
                Dim pUpd As New TUpdate(_Transaccion.Conexion)
                pUpd.Table = "Seg_Version_Maquina_File"

                pUpd.SetValue("VerMaqFile_Version", New TValue(pVersion))
                pUpd.SetValue("VerMaqFile_Corrido", New TValue(Now))
                pUpd.SetValue("VerMaqFile_Fec_Actualizacion", New TValue(Now))
                pUpd.Where(New TField("Modulo_id"), , New TValue(_Cols.Modulo_Id))
                pUpd.Where(New TField("VerMaq_id"), , New TValue(pMachineName))
                pUpd.Where(New TField("VerMaqFile_id"), , New TValue(pFile))
                If pUpd.Execute Then
                    ' Zero affected rows means there is no history row yet for this module,
                    ' machine and file.
                    If pUpd.RowAfected = 0 Then
                        Dim pIns As New TInsert(_Transaccion.Conexion)
                        pIns.Table = "Seg_Version_Maquina_File"
                        pIns.Into("Modulo_id", New TValue(_Cols.Modulo_Id))
                        pIns.Into("VerMaq_id", New TValue(pMachineName))
                        pIns.Into("VerMaqFile_Version", New TValue(pVersion))
                        pIns.Into("VerMaqFile_Inicio", New TValue(Now))
                        pIns.Into("VerMaqFile_Corrido", New TValue(Now))
                        pIns.Into("VerMaqFile_id", New TValue(pFile))
                        pIns.Into("VerMaqFile_Fec_Actualizacion", New TValue(Now))
                        pIns.Execute()
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' Writes the version parts in _Cols onto the module's own Seg_Modulo row, matched by id.
        ''' Errors go to _MsgError only, without Save_Msg.
        ''' </summary>
        Private Function Modificar_Version() As Boolean
            Try
                Dim pUpd As New TUpdate(_Transaccion.Conexion)

                pUpd.Table = "seg_modulo"
                pUpd.SetValue("Modulo_Major", New TValue(_Cols.Major))
                pUpd.SetValue("Modulo_Minor", New TValue(_Cols.Minor))
                pUpd.SetValue("Modulo_Release", New TValue(_Cols.Release))
                pUpd.SetValue("Modulo_Build", New TValue(_Cols.Build))
                pUpd.SetValue("Modulo_Fec_Actualizacion", New TValue(Now))
                pUpd.Where(New TField("Modulo_Id"), , New TValue(_Cols.Modulo_Id))

                If pUpd.Execute Then
                    Return True
                Else
                    _MsgError = pUpd.MSG_Error
                    Return False
                End If
            Catch ex As Exception
                _MsgError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Applies the same per-file decision and result rules as Verificar_Version_Sucursal, but
        ''' against Seg_Modulo_File, filtered only by module id and the row's File value, without
        ''' the pEmp_id and pSuc_id filters.
        ''' </summary>
        Private Function Verificar_Version(ByVal pDatos As DataTable, ByVal pMachineName As String) As VersionEstado
            Dim pResp As VersionEstado = VersionEstado.VersionDesactualizada
            Dim pQuery As New TQuery(_Transaccion.Conexion)
            For Each pRow As DataRow In pDatos.Rows
                ' Clear resets the single shared builder for each file row.
                pQuery.Clear()
                pQuery.Selected(New TField("A", "Modulo_Nombre", "Nombre"))
                pQuery.Selected(New TField("A", "Modulo_Major", "Mayor"))
                pQuery.Selected(New TField("A", "Modulo_Minor", "Menor"))
                pQuery.Selected(New TField("A", "Modulo_Release", "Release"))
                pQuery.Selected(New TField("A", "Modulo_Build", "Build"))
                pQuery.Selected(New TField("A", "Modulo_Versiones_Atras", "Atrás"))
                pQuery.From(New TFrom("Seg_Modulo_File", "A", True))
                pQuery.Where(New TField("A", "Modulo_Id"), , New TValue(_Cols.Modulo_Id))
                pQuery.Where(New TField("A", "Modulo_Nombre"), , New TValue(pRow("File")))
                If pQuery.Open() Then
                    ' As in the branch variant, Server_Directory and URL are filled for every row
                    ' whose lookup succeeded, before knowing whether the file exists on the
                    ' server.
                    pRow("Server_Directory") = _Cols.Nombre.Trim.Replace("-", "").Replace(" ", "")
                    pRow("URL") = ""
                    If pQuery.RowCount > 0 Then
                        Dim pSer As DataRow = pQuery.Data.Rows(0)
                        pRow("MajorServer") = pSer("Mayor")
                        pRow("MinorServer") = pSer("Menor")
                        pRow("ReleaseServer") = pSer("Release")
                        pRow("BuildServer") = pSer("Build")
                        '   Realizar la Comparación o puntuación de la Versión
                        Dim pNumLocal As Double = Genere_Numero(pRow("MajorLocal"), pRow("MinorLocal"), pRow("ReleaseLocal"), pRow("BuildLocal"))
                        ' pNumLocal is the value Actualizar_maquina stores for this machine.
                        Dim pNumServer As Double = Genere_Numero(pSer("Mayor"), pSer("Menor"), pSer("Release"), pSer("Build"))
                        ' The packed numbers overlap once a part passes 999 (1.0.1.1500 packs above 1.0.2.0),
                        ' so the sign comes from the versions themselves.
                        Dim pDif As Double = Math.Sign(New Version(pSer("Mayor"), pSer("Menor"), pSer("Release"), pSer("Build")).CompareTo( _
                            New Version(pRow("MajorLocal"), pRow("MinorLocal"), pRow("ReleaseLocal"), pRow("BuildLocal")))) * Math.Max(Math.Abs(pNumServer - pNumLocal), 1)
                        ' Uses the same signed distance as the branch variant: the sign comes from
                        ' comparing the versions, and the size is the packed gap, at least 1.
                        pRow("Priority") = TipoOperacionPrioridad.Ninguna
                        If pDif = 0 Then
                            pRow("Operation") = TipoOperacionFile.sinCambios
                        ElseIf pDif > 0 Then
                            pRow("Operation") = TipoOperacionFile.actualizar
                            ' Inside the Versiones_Atras range the update stays optional; beyond
                            ' it the result becomes mandatory, whatever earlier rows set.
                            If Math.Abs(pDif) <= _Cols.Versiones_Atras Then  '   Rango de Actualización
                                pRow("Priority") = TipoOperacionPrioridad.Ninguna
                                If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.ActualizarVersion
                            Else
                                pRow("Priority") = TipoOperacionPrioridad.Alta
                                pResp = VersionEstado.ObligatorioActualizarVersion
                            End If
                        ElseIf pDif < 0 Then
                            ' An older server copy means removal at high priority.
                            pRow("Operation") = TipoOperacionFile.eliminar
                            pRow("Priority") = TipoOperacionPrioridad.Alta
                            If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.OperacionesPendientes
                        End If
                        '   Actualizar Maquina
                        Actualizar_maquina(pRow("File"), pNumLocal, pMachineName)
                    Else
                        ' A file unknown to the server also counts as pending removal, and it gets
                        ' no machine history row.
                        If pResp = VersionEstado.VersionDesactualizada Then pResp = VersionEstado.OperacionesPendientes
                        pRow("Operation") = TipoOperacionFile.eliminar

                        pRow("Priority") = TipoOperacionPrioridad.Alta
                    End If
                End If
            Next

            Return pResp
        End Function
#End Region

    End Class
End Namespace
