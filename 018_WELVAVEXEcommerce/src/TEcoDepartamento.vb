Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
''' <summary>
'''  esta clase representa la tabla: Eco_Departamento.....
''' </summary>
''' <remarks></remarks>
Public Class TEcoDepartamento
    Inherits TManagerTable
    ''' <summary>
    '''  las columnnas de la base de datos que pertenecen a ... Eco_Departamento.....
    ''' </summary>
    ''' <remarks></remarks>
    Private _Cols As New TRegEcoDepartamento
#Region "Funciones Publicas"
    ''' <summary>
    '''  la conexion que usaran todos los metodos de la clase..Eco_Departamento...
    ''' </summary>
    ''' <param name="pConexion">representa la conexion que va a utilizar la clase</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    '''  cuando se cargue cualquier metodo can o find el registro de la base de datos se cargar&#225; aqui
    ''' </summary>
    ''' <value>propiedad que almacenara del record</value>
    ''' <returns>el registro actual de la tabla</returns>
    ''' <remarks></remarks>
    Public Property Col() As TRegEcoDepartamento
        Get
            Return _Cols
        End Get
        Set(value As TRegEcoDepartamento)
            _Cols = value
        End Set
    End Property
#End Region

#Region "Funciones Overrides"
    ''' <summary>
    ''' insertar un nuevo registro de la table... Eco_Departamento..
    ''' </summary>
    ''' <returns>devuelve falso si no se pudo insertar y True si inserto</returns>
    ''' <remarks>el msgError retornara el error ala hora de insertar</remarks>
    Public Overrides Function Insert() As Boolean
        Try
            Dim vqry As New TInsert(_Transaccion.Conexion)
            ' Any Departamento_Id already in Col is replaced by the next number for _Cols.Emp_Id.
            ' For that reason Emp_Id has to be set before Insert is called.
            _Cols.Departamento_Id = GetNext_Identity()
            vqry.Table = "Eco_Departamento"
            vqry.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            vqry.Into("Depto_Id", New TValue(_Cols.Departamento_Id))
            vqry.Into("Depto_Nombre", New TValue(_Cols.Nombre))
            vqry.Into("Depto_Estado", New TValue(_Cols.Estado))
            vqry.Into("Depto_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            vqry.Into("Depto_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
            vqry.Into("Depto_Imagen_Menu", New TValue(_Cols.Imagen_Menu))
            vqry.Into("Depto_Imagen_Header", New TValue(_Cols.Imagen_Header))
            ' Now is the local time of the machine running this code, not the database server's
            ' time.
            vqry.Into("Depto_Fec_Actualizacion", New TValue(Now))
            If vqry.Execute() Then
                Return True
            Else
                Save_Msg(Me, vqry.MSG_Error, "Insert")
                _MsgError = vqry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' actualizar los datos de la tabla.... Eco_Departamento....
    ''' </summary>
    ''' <returns>devuelve falso si no se pudo actualizar y True si actualiz&#243;</returns>
    ''' <remarks>el msgError retornara el error ala hora de acutalizar</remarks>
    Public Overrides Function Modify() As Boolean
        Try
            Dim vqry As New TUpdate(_Transaccion.Conexion)
            vqry.Table = "Eco_Departamento"
            vqry.SetValue("Depto_Nombre", New TValue(_Cols.Nombre))
            vqry.SetValue("Depto_Estado", New TValue(_Cols.Estado))
            vqry.SetValue("Depto_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            vqry.SetValue("Depto_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))
            vqry.SetValue("Depto_Imagen_Menu", New TValue(_Cols.Imagen_Menu))
            vqry.SetValue("Depto_Imagen_Header", New TValue(_Cols.Imagen_Header))
            vqry.SetValue("Depto_Fec_Actualizacion", New TValue(Now))
            ' Both key columns are only filters and are never changed, so an Update cannot move a
            ' department to another company or Id.
            vqry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vqry.Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Departamento_Id))
            ' The result follows Execute only. RowAfected is not checked here, so it is not known
            ' whether a row with this key existed.
            If vqry.Execute() Then
                Return True
            Else
                Save_Msg(Me, vqry.MSG_Error, "Modify")
                _MsgError = vqry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' eliminar un registro de la tabla....Eco_Departamento....
    ''' </summary>
    ''' <returns>devuelve falso si no se pudo eliminar y True si elimino</returns>
    ''' <remarks>el msgError retornara el error de eliminar</remarks>
    Public Overrides Function Remove() As Boolean
        Try
            Dim vqry As New TDelete(_Transaccion.Conexion)
            vqry.Table = "Eco_Departamento"
            vqry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vqry.Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Departamento_Id))
            If vqry.Execute() Then
                Return True
            Else
                Save_Msg(Me, vqry.MSG_Error, "Remove")
                _MsgError = vqry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lista un conjunto de regustro a partir de un Primary Key de la tabla...Eco_Departamento....
    ''' </summary>
    ''' <returns>devuelve falso si no se pudo listar y True si listo</returns>
    ''' <remarks>el msgError retornara el error de listar</remarks>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim vqry As New TQuery(_Transaccion.Conexion)
            vqry.Selected(New TField("A", "Emp_Id"))
            vqry.Selected(New TField("A", "Depto_Id"))
            vqry.Selected(New TField("A", "Depto_Nombre"))
            vqry.Selected(New TField("A", "Depto_Estado"))
            vqry.Selected(New TField("A", "Depto_Etiqueta_Titulo"))
            vqry.Selected(New TField("A", "Depto_Meta_Descripcion"))
            vqry.Selected(New TField("A", "Depto_Imagen_Menu"))
            vqry.Selected(New TField("A", "Depto_Imagen_Header"))
            vqry.From(New TFrom("Eco_Departamento", "A", True))
            vqry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vqry.Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Departamento_Id))
            If vqry.Open() Then
                If vqry.RowCount > 0 Then
                    _Eof = False
                    Clear()   'Limpiamos la data anterior
                    ' The earlier data is cleared first because Record_Load always reads the first
                    ' row of the first table.
                    _Data.Tables.Add(vqry.Data)  'Carga data con la nueva informacion
                    Record_Load()   'Cargas las columnas con el primer registro de la data
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' When nothing is found, Col is reset, and that includes Emp_Id and
                    ' Departamento_Id. Set them again before the next ListKey, Modify or Remove.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, vqry.MSG_Error, "ListKey")
                _MsgError = vqry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lista un conjunto de datos apartir de un filtro <see cref="ParamFilter">ParamFilter</see> de la tabla..Eco_Departamento.....
    ''' </summary>
    ''' <param name="Param">variable de tipo ParamFilter que limintara el conjunto de datos</param>
    ''' <returns>siempre True</returns>
    ''' <remarks></remarks>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista un conjunto de datos apartir de un filtro <see cref="ParamFilter">ParamFilter</see> de la tabla..Eco_Departamento....
    ''' </summary>
    ''' <param name="Param">variable de tipo ParamFilter que limintara el conjunto de datos</param>
    ''' <returns>el conjunto de datos de la table..Eco_Departamento..</returns>
    ''' <remarks>
    ''' se listan los registros de la empresa de Param, filtrados por nombre o por Id
    ''' segun Param.TipoFiltro
    ''' </remarks>
    Public Function ListFiltro(Param As ParamFilter) As List(Of TRegEcoDepartamento)
        Try
            Dim vqry As New TQuery(_Transaccion.Conexion)
            Dim vLista As New List(Of TRegEcoDepartamento)

            vqry.Selected(New TField("A", "Depto_Id", "Id"))
            vqry.Selected(New TField("A", "Depto_Nombre", "Nombre"))

            vqry.From(New TFrom("Eco_Departamento", "A", True))
            vqry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Any other TipoFiltro filters by company only and returns all of that company's
            ' departments.
            If Param.TipoFiltro = TParam.Descripcion Then
                vqry.Where(New TField("A", "Depto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then
                ' Param.Nombre is compared against Depto_Id in this case.
                vqry.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            ' Unlike Lista, this result is sorted by name.
            vqry.OrdenBy(New TField("A", "Depto_Nombre"), TipoOrden.Ascendente)

            If vqry.Open Then
                If vqry.RowCount > 0 Then
                    Dim vREG As DataRow
                    For Each vREG In vqry.Data.Rows
                        Dim vRegDepto As New TRegEcoDepartamento
                        vRegDepto.Departamento_Id = vREG("Id")
                        vRegDepto.Nombre = vREG("Nombre")
                        vLista.Add(vRegDepto)
                    Next
                Else
                    ' No rows gives Nothing instead of an empty list, and so does a failed query
                    ' or an exception. Callers must check for Nothing before looping.
                    vLista = Nothing
                End If
            Else
                vLista = Nothing
            End If
            Return vLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lista los departamentos de una empresa de la tabla..Eco_Departamento....
    ''' </summary>
    ''' <param name="pEmp_Id">Codigo de la empresa</param>
    ''' <returns>el conjunto de datos de la table..Eco_Departamento..</returns>
    ''' <remarks>
    ''' se listan todos los registros apartir de un Codigo de empresa
    ''' </remarks>
    Public Function Lista(pEmp_Id As Integer) As List(Of TRegEcoDepartamento)
        Try
            Dim vqry As New TQuery(_Transaccion.Conexion)
            Dim vLista As New List(Of TRegEcoDepartamento)

            vqry.Selected(New TField("A", "Depto_Id", "Id"))
            vqry.Selected(New TField("A", "Depto_Nombre", "Nombre"))
            vqry.From(New TFrom("Eco_Departamento", "A", True))
            ' No ORDER BY is set, so the row order is whatever the database returns.
            vqry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If vqry.Open Then
                If vqry.RowCount > 0 Then
                    Dim vREG As DataRow
                    For Each vREG In vqry.Data.Rows
                        Dim vRegDepto As New TRegEcoDepartamento
                        vRegDepto.Departamento_Id = vREG("Id")
                        vRegDepto.Nombre = vREG("Nombre")
                        vLista.Add(vRegDepto)
                    Next
                Else
                    ' As in ListFiltro, a company with no departments gives Nothing rather than an
                    ' empty list.
                    vLista = Nothing
                End If
            Else
                vLista = Nothing
            End If
            Return vLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

#Region "funciones privadas"

    ''' <summary>
    ''' Guarda Deptos en la DB convertir&#225; los errores a errores que entiendan los usuarios. en el.....Eco_Departamento....
    ''' </summary>
    ''' <param name="pEmp_Id">Empresa que se actualizar&#225;n los departamentos</param>
    ''' <param name="pListaDepto">Lista de los departamentos que se deben guardar en la DB</param>
    ''' <returns>Si guard&#243; o no</returns>
    ''' <remarks></remarks>
    Public Function Depto_InsertaLDCOM(pEmp_Id As Integer, pListaDepto As List(Of TRegDepartamento)) As Boolean
        Try
            Dim vQry As New TUpdate(_Transaccion.Conexion)
            vQry.Clear()
            ' Every active department of the company is set to "I" before the loop. Any department
            ' missing from pListaDepto stays inactive, and each listed one is set back to "A"
            ' below. Doing the loop first would switch the whole list off again.
            vQry.SetValue("Depto_Estado", New TValue("I"))
            vQry.Table = "Eco_Departamento"
            vQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            vQry.Where(New TField("Depto_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            If Not vQry.Execute Then
                Save_Msg(Me, vQry.MSG_Error, "Departamento_InsertaLDCOM")
                _MsgError = vQry.MSG_Error
                Return False
            End If


            ' With an empty list this leaves every department of the company inactive and returns
            ' True. A list of Nothing raises an exception here, which is caught and returns False.
            For Each reg As TRegDepartamento In pListaDepto
                ' The same TUpdate is reused for every department, so it is cleared first.
                ' Otherwise the SetValue and Where calls from the previous department would still
                ' be on it.
                vQry.Clear()
                vQry.Table = "Eco_Departamento"
                vQry.SetValue("Depto_Nombre", New TValue(reg.Nombre))
                vQry.SetValue("Depto_Estado", New TValue("A"))
                vQry.SetValue("Depto_Etiqueta_Titulo", New TValue(reg.Etiqueta_Titulo))
                vQry.SetValue("Depto_Meta_Descripcion", New TValue(reg.Meta_Descripcion))
                vQry.SetValue("Depto_Imagen_Menu", New TValue(reg.Imagen_Path_Menu))
                vQry.SetValue("Depto_Imagen_Header", New TValue(reg.Imagen_Path_Encabezado))
                vQry.SetValue("Depto_Fec_Actualizacion", New TValue(Now))
                vQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                vQry.Where(New TField("Depto_Id"), OperadoresFiltros.Igual, New TValue(reg.Depto_Id))

                If vQry.Execute() Then
                    ' No row matched this company and Id, so the department is inserted. It keeps
                    ' the Id sent by the main system rather than taking GetNext_Identity, so both
                    ' sides share the same Depto_Id. If the list repeats an Id, the later entry
                    ' updates the row the earlier one inserted, so the last entry wins.
                    If vQry.RowAfected = 0 Then
                        'Si no se actualizo el departamento es probable que no este el registro
                        Dim vqryDet As New TInsert(_Transaccion.Conexion)
                        vqryDet.Table = "Eco_Departamento"
                        vqryDet.Into("Emp_Id", New TValue(pEmp_Id))
                        vqryDet.Into("Depto_Id", New TValue(reg.Depto_Id))
                        vqryDet.Into("Depto_Nombre", New TValue(reg.Nombre))
                        vqryDet.Into("Depto_Estado", New TValue("A"))
                        vqryDet.Into("Depto_Etiqueta_Titulo", New TValue(reg.Etiqueta_Titulo))
                        vqryDet.Into("Depto_Meta_Descripcion", New TValue(reg.Meta_Descripcion))
                        vqryDet.Into("Depto_Imagen_Menu", New TValue(reg.Imagen_Path_Menu))
                        vqryDet.Into("Depto_Imagen_Header", New TValue(reg.Imagen_Path_Encabezado))
                        vqryDet.Into("Depto_Fec_Actualizacion", New TValue(Now))
                        If Not vqryDet.Execute() Then
                            Save_Msg(Me, vqryDet.MSG_Error, "Insert")
                            _MsgError = vqryDet.MSG_Error
                            ' Returning here leaves the deactivation and the departments handled
                            ' before this one already written through _Transaccion. The caller
                            ' decides whether that work is kept.
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, vQry.MSG_Error, "Modify")
                    _MsgError = vQry.MSG_Error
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
    ''' rellena todas las propiedades (las columnas) a partir de lo que contenga la data.....Eco_Departamento....
    ''' </summary>
    ''' <remarks>usar esto solo cuando el datatable sea creado apartir de la misma tabla</remarks>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Departamento_Id = .Item("Depto_Id")
            _Cols.Estado = .Item("Depto_Estado")
            ' Null text columns are loaded as "". Emp_Id, Depto_Id and Depto_Estado are copied
            ' without that check.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Depto_Nombre")), .Item("Depto_Nombre"), "")
            _Cols.Etiqueta_Titulo = IIf(Not IsDBNull(.Item("Depto_Etiqueta_Titulo")), .Item("Depto_Etiqueta_Titulo"), "")
            _Cols.Meta_Descripcion = IIf(Not IsDBNull(.Item("Depto_Meta_Descripcion")), .Item("Depto_Meta_Descripcion"), "")
            _Cols.Imagen_Menu = IIf(Not IsDBNull(.Item("Depto_Imagen_Menu")), .Item("Depto_Imagen_Menu"), "")
            _Cols.Imagen_Header = IIf(Not IsDBNull(.Item("Depto_Imagen_Header")), .Item("Depto_Imagen_Header"), "")
        End With
    End Sub

    ''' <summary>
    ''' retorna el proxio consecutivo de la tablas
    ''' </summary>
    ''' <returns>el valor del proxio registro de la tabla</returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetNext_Identity() As Long
        Dim vqry As New TQuery(_Transaccion.Conexion)
        vqry.Selected(New TMax(New TField("A", "Depto_Id"), "Maximo"))
        vqry.From(New TFrom("Eco_Departamento", "A", True))
        vqry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If vqry.Open() Then
            ' MAX over a company with no departments gives one row holding NULL, so that company's
            ' first department gets Id 1.
            If IsDBNull(vqry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' The next Id is the company's highest plus one. For example, if the highest
                ' Depto_Id is 7, the new department gets 8.
                Return vqry.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(vqry.MSG_Error)
        End If
    End Function
#End Region

End Class
