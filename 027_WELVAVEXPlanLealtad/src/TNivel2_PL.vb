' Maps rows of the Nivel2 table, keyed by company, Nivel1 id and Nivel2 id, onto the TRegNivel2_PL
' record held in _Cols, building every statement with the query builder classes on the inherited
' transaction's connection. Callers fill Col and then call Insert, Modify, Remove or ListKey;
' Insert numbers the new row itself through GetNext_Identity, and a ListKey hit reloads _Cols
' through Record_Load and then fills the level titles through CargarTitulos. List puts a filtered,
' name-ordered result into the inherited _Data set, while Lista returns the same filter as a list
' of new records. Failures are logged through Metodos.Save_Msg and kept in _MsgError, and each
' public method reports them by returning False or Nothing.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Comunicacion


Namespace WELVAVEX.PlanLealtad
    Public Class TNivel2_PL
        Inherits TManagerTable

        ''' <summary>
        ''' Working record shared by every method: its key and name fields are read to build each
        ''' statement and are overwritten by Record_Load, CargarTitulos and the Initialize calls.
        ''' The Col setter swaps the object, so later calls act on whatever record was last
        ''' assigned.
        ''' </summary>
        Private _Cols As New TRegNivel2_PL
#Region "Propiedades"

        ''' <summary>
        ''' Acceso al registro columnas de la tabla
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Col() As TRegNivel2_PL
            Get
                Return _Cols
            End Get
            Set(ByVal Value As TRegNivel2_PL)
                _Cols = Value
            End Set
        End Property

#End Region
#Region "Constructores"

        ''' <summary>
        ''' Constructor 
        ''' </summary>
        ''' <param name="pConexion"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal pConexion As Acceso_Generico)
            MyBase.New(pConexion)
        End Sub

#End Region
#Region "Metodos Generador"

        ''' <summary>
        ''' Adiciona registro a la tabla 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Insert() As Boolean

            Try

                Dim MQuery As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                MQuery.Table = "Nivel2"

                ' Selecciono el Identity
                _Cols.Nivel2_id = GetNext_Identity()

                ' The id is assigned into _Cols before the insert, so it stays visible to the
                ' caller afterwards. For example, existing ids 1, 2 and 5 under the same company
                ' and Nivel1 give 6. If GetNext_Identity throws, the Catch below returns False and
                ' no insert runs.
                MQuery.Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_id))
                MQuery.Into("Nivel1_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel1_id))
                MQuery.Into("Nivel2_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel2_id))
                MQuery.Into("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
                ' The update timestamp comes from this process's local clock through Now, not from
                ' the database server.
                MQuery.Into("Nivel2_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                ' On success the implicit function return value is set to True. On failure the
                ' builder's message is logged with "Insert" as its source and copied into
                ' _MsgError.
                If MQuery.Execute() Then
                    Insert = True
                Else
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Insert")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If

            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            Finally

            End Try

        End Function

        ''' <summary>
        ''' Modifica el registro de la tabla 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Modify() As Boolean

            Try
                Dim MQuery As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                MQuery.Table = "Nivel2"
                ' Only the name and timestamp are rewritten. The three key parts in _Cols pick the
                ' row, so a key cannot be changed through Modify.
                MQuery.SetValue("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
                MQuery.SetValue("Nivel2_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))

                ' The success path sets the implicit return value. The failure path mirrors
                ' Insert, tagging the log entry "Modify".
                If MQuery.Execute Then
                    Modify = True
                Else
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Modify")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            Finally

            End Try

        End Function

        ''' <summary>
		''' Elimina un registro de la tabla 
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Overrides Function Remove() As Boolean

            Try
                Dim MQuery As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                MQuery.Table = "Nivel2"

                'selecciono el identity
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))

                If MQuery.Execute Then
                    Return True
                Else
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "Remove")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            Finally

            End Try

        End Function

        ''' <summary>
        ''' Chequea si existe o no el registro
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ListKey() As Boolean

            Try

                Dim MQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                ' These column names match the ones Record_Load reads, so a rename here must be
                ' mirrored there.
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"))
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"))
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"))

                MQuery.From(New TFrom("Nivel2", "A", True))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel2_id))

                ' Clear runs before the add so that table 0 is this result, which Record_Load
                ' reads at row 0. If several rows match, only the first one is loaded into _Cols.
                If MQuery.Open Then
                    If MQuery.RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(MQuery.Data)
                        Record_Load()

                        ' Titles are reread from the general parameters on every hit, so a
                        ' successful ListKey opens one more query.
                        CargarTitulos()

                        Return True
                    Else
                        ' On a miss _Cols is reset, so the key values the caller set are lost. A
                        ' miss and a failed query both return False; only _MsgError and _Eof tell
                        ' them apart.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "ListKey")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If

            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            Finally

            End Try

        End Function

        ''' <summary>
        ''' List los registros de la tabla
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

            Try
                ' The configured Nivel2 label becomes the heading of the name column, with
                ' "Nivel2" used when the parameters can't be loaded.
                Dim MParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                Dim PNivel2 As String

                If MParam.Load Then
                    PNivel2 = MParam.Param.Nivel2_Name
                Else
                    PNivel2 = "Nivel2"
                End If

                Dim MQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id", "Id"))
                ' Because of that alias, the name column in _Data has no fixed name and varies
                ' with configuration.
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre", PNivel2))

                MQuery.From(New TFrom("Nivel2", "A", True))

                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))

                ' Cadena adds a Parecido match of the name against Param.Nombre, and Codigo adds
                ' an exact id match. Any other filter type lists every Nivel2 row under the given
                ' company and Nivel1.
                If Param.TipoFiltro = TParam.Cadena Then
                    MQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    MQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                'Order By
                MQuery.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)

                If MQuery.Open Then
                    ' An empty result still returns True, with _Eof set. Only a failed query
                    ' returns False.
                    _Eof = (MQuery.RowCount <= 0)

                    Clear()
                    _Data.Tables.Add(MQuery.Data)
                    _MsgError = ""

                    '---------Inicializa campos del Registro-----------------
                    _Cols.Initialize()
                    Return True
                Else
                    Metodos.Save_Msg(Me, MQuery.MSG_Error, "List")
                    _MsgError = MQuery.MSG_Error
                    Return False
                End If
            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return False
            Finally

            End Try

        End Function

        ''' <summary>
        ''' Uses the same filters and ordering as List but returns detached records instead of
        ''' filling _Data. The name column uses the fixed alias "Nombre", so the records don't
        ''' depend on the configured label.
        ''' </summary>
        Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel2_PL)
            Try
                Dim MParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                Dim MReturn As New List(Of TRegNivel2_PL)
                Dim PNivel2 As String

                If MParam.Load Then
                    PNivel2 = MParam.Param.Nivel2_Name
                Else
                    PNivel2 = "Nivel2"
                End If

                Dim MQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id", "Id"))
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre", "Nombre"))
                MQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id", "Nivel1"))

                MQuery.From(New TFrom("Nivel2", "A", True))

                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))

                If Param.TipoFiltro = TParam.Cadena Then
                    MQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Codigo Then
                    MQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If

                'Order By
                MQuery.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_Nombre"), TipoOrden.Ascendente)

                ' A failed query gives Nothing and an empty result gives an empty list. An
                ' exception, including a DBNull id during the copy, also gives Nothing with
                ' _MsgError set.
                If MQuery.Open Then
                    For Each MRow As DataRow In MQuery.Data.Rows
                        ' Each record gets only the id, name and Nivel1 values. Emp_id is not
                        ' selected, so it is not copied.
                        Dim row_new As New TRegNivel2_PL
                        row_new.Nivel2_id = MRow("Id")
                        ' IIf evaluates both branches, which is harmless here because reading a
                        ' DBNull item doesn't throw; a null name becomes "".
                        row_new.Nombre = IIf(Not IsDBNull(MRow("Nombre")), MRow("Nombre"), "")
                        row_new.Nivel1_id = MRow("Nivel1")
                        MReturn.Add(row_new)
                    Next
                Else
                    MReturn = Nothing
                End If

                Return MReturn

            Catch Ex As Exception
                Metodos.Save_Msg(Me, Ex.Message, Ex.Source)
                _MsgError = Ex.Message
                Return Nothing
            End Try
        End Function

#End Region
#Region "Functiones y Sub Privadas"

        ''' <summary>
        ''' Carga el registro en la columna 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overloads Overrides Sub Record_Load()

            ' The record is reset first so that fields not read from the row start from the values
            ' Initialize gives them. The code assumes table 0 has at least one row, which ListKey
            ' checks with RowCount > 0 before calling.
            _Cols.Initialize()

            With _Data.Tables(0).Rows(0)
                _Cols.Emp_id = .Item("Emp_id")
                _Cols.Nivel1_id = .Item("Nivel1_id")
                _Cols.Nivel2_id = .Item("Nivel2_id")

                _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel2_Nombre")), .Item("Nivel2_Nombre"), "")
            End With

        End Sub

        ''' <summary>
        ''' Selecciona el siguiente indice
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetNext_Identity() As Long

            Dim MQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The maximum is taken per company and Nivel1, so Nivel2 numbering restarts under each
            ' Nivel1. With no rows, MAX yields DBNull and the result is 1; with a maximum of 7,
            ' the result is 8.
            MQuery.Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Nivel2_id"), "Maximo"))
            MQuery.From(New TFrom("Nivel2", "A", True))
            MQuery.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            MQuery.Where(New WELVAVEX.AccesoDatos.TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))
            If MQuery.Open Then
                If IsDBNull(MQuery.Data.Rows(0)("Maximo")) Then
                    Return 1
                Else
                    Return MQuery.Data.Rows(0)("Maximo") + 1
                End If

            End If
            ' A failed query raises an error carrying the query message.
            Throw New Exception(MQuery.MSG_Error)

        End Function

        ''' <summary>
        ''' Carga los titulos, traidos de paramtros
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CargarTitulos()
            ' Uses the same fallback as List: when the parameters don't load, the plain labels
            ' "Nivel1" and "Nivel2" are used.
            Dim MParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

            If MParam.Load Then
                _Cols.Titulo_Nivel1 = MParam.Param.Nivel1_Name
                _Cols.Titulo_Nivel2 = MParam.Param.Nivel2_Name
            Else
                _Cols.Titulo_Nivel1 = "Nivel1"
                _Cols.Titulo_Nivel2 = "Nivel2"
            End If
        End Sub

#End Region

    End Class
End Namespace
