' Reads and replaces the links between one company's article and its characteristic subgroup
' details, using the connection of the transaction inherited from TManagerTable. ListaXArticulo
' filters on the Emp_Id and Articulo_Id held in Col, so Col must be filled first. It queries
' Caracteristica_x_Articulo left-joined to its subgroup detail and subgroup, and maps each row
' into a record. AsociarCaracteristicasArticulo deletes the article's existing links and inserts
' the given list. Both store failure text in _MsgError; the list method then returns Nothing and
' the association returns False.
#Region "Imports"

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

#End Region

Public Class TCaracteristicaXArticulo

    Inherits TManagerTable

    ''' <summary>
    ''' Holds the filter values; ListaXArticulo reads only Emp_Id and Articulo_Id from it, and Col
    ''' can replace the whole record.
    ''' </summary>
    Private _Cols As TRegCaracteristica_x_Articulo = New TRegCaracteristica_x_Articulo()

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegCaracteristica_x_Articulo
        Get
            Return _Cols
        End Get
        Set(value As TRegCaracteristica_x_Articulo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty list when no rows match and Nothing on a query error or exception. Each
    ''' record gets only the four selected columns, so Emp_Id and Usuario_Id stay at their defaults.
    ''' </summary>
    Public Function ListaXArticulo() As List(Of TRegCaracteristica_x_Articulo)

        Dim _LsCaracteristicaXArticulo As List(Of TRegCaracteristica_x_Articulo) = New List(Of TRegCaracteristica_x_Articulo)

        Try

            Dim _QCaracteristicaXArticulo As TQuery

            ' 1. Asignar a las varibles las tablas con los datos que se requieren en el joint (caracteristica_subGrupo_Detalle)

            Dim _JCaractSubGrupoDetalle As TJoin = New TJoin(TTipoJoin.Left,
                                                             "Caracteristica_SubGrupo_Detalle", "B", True)

            ' 2. Crear las condiciones que relacionan a la tabla caracteristica_x_Artiulo con Caracteristica_SubGrupo_Detalle

            _JCaractSubGrupoDetalle.Where(New TField("B", "CaracterSubGrupoDet_Id"),
                                          OperadoresFiltros.Igual,
                                          New TField("A", "CaracterSubGrupoDet_Id"))

            ' 3. Se crean variables requeridas para la condición de [Caracteristica_SubGrupo]

            Dim _JCaractSubGrupo As TJoin = New TJoin(TTipoJoin.Left,
                                                      "Caracteristica_SubGrupo", "C", True)

            ' 4. Se establecen las relaciones entre la tabla de Caracteristica_SubGrupo_detalle y Caracteristica_SubGrupo

            _JCaractSubGrupo.Where(New TField("C", "CaracterSubGrupo_Id"),
                                   OperadoresFiltros.Igual,
                                   New TField("B", "CaracterSubGrupo_Id"))

            ' 5. Se inicializa la variable de _QCaracteristicaXArticulo y se le asignan los parametros requeridos.

            _QCaracteristicaXArticulo = New TQuery(Me._Transaccion.Conexion)
            _QCaracteristicaXArticulo.Selected(New TField("A", "Articulo_Id"))
            _QCaracteristicaXArticulo.Selected(New TField("A", "CaracterSubGrupoDet_Id"))
            ' The subgroup and group ids come from alias C, which is reached only through B's
            ' detail row, so both joins are needed to fill them.
            _QCaracteristicaXArticulo.Selected(New TField("C", "CaracterSubGrupo_Id"))
            _QCaracteristicaXArticulo.Selected(New TField("C", "CaracterGrupo_Id"))

            ' A is added as the base table before the joins, and C's condition refers to alias B,
            ' so B's join is added before C's.
            _QCaracteristicaXArticulo.From(New TFrom("Caracteristica_x_Articulo", "A", True))
            _QCaracteristicaXArticulo.From(_JCaractSubGrupoDetalle)
            _QCaracteristicaXArticulo.From(_JCaractSubGrupo)

            ' 6. Se establecen las condiciones del Where 

            _QCaracteristicaXArticulo.Where(New TField("A", "Emp_Id"),
                                            OperadoresFiltros.Igual,
                                            New TValue(Me._Cols.Emp_Id))
            ' Rows are filtered by both the company and the article taken from Col.
            _QCaracteristicaXArticulo.Where(New TField("A", "Articulo_Id"),
                                            OperadoresFiltros.Igual,
                                            New TValue(Me._Cols.Articulo_Id))

            If _QCaracteristicaXArticulo.Open Then
                ' The rows are cast to IEnumerable and then to Object so LINQ can run over them,
                ' and each row is read by column name through late binding.
                _LsCaracteristicaXArticulo = CType(_QCaracteristicaXArticulo.Data.Rows,
                                                             IEnumerable).Cast(Of Object).
                                                        Select(Function(A)
                                                                   Dim _tCaracteristica As TRegCaracteristica_x_Articulo = New TRegCaracteristica_x_Articulo()
                                                                   _tCaracteristica.Articulo_Id = A("Articulo_Id")
                                                                   _tCaracteristica.CaracterGrupo_Id = A("CaracterGrupo_Id")
                                                                   _tCaracteristica.CaracterSubGrupo_Id = A("CaracterSubGrupo_Id")
                                                                   _tCaracteristica.CaracterSubGrupoDet_Id = A("CaracterSubGrupoDet_Id")

                                                                   Return _tCaracteristica
                                                               End Function).ToList
            Else
                Throw New Exception(_QCaracteristicaXArticulo.MSG_Error)
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _LsCaracteristicaXArticulo = Nothing
        End Try

        Return _LsCaracteristicaXArticulo

    End Function

    ''' <summary>
    ''' Works as a replace: the company and article of the first element choose which rows are
    ''' deleted, then every element is inserted. For example, three records for article 10 remove
    ''' all of article 10's links and add three rows. Returns True only if the delete and every
    ''' insert succeed.
    ''' </summary>
    Public Function AsociarCaracteristicasArticulo(pCaracteristicas As List(Of TRegCaracteristica_x_Articulo)) As Boolean

        Dim _Funciono As Boolean = True

        Try

            ' A null or empty list deletes nothing and returns False, so this method cannot be
            ' used to clear all of an article's links.
            If Not IsNothing(pCaracteristicas) AndAlso pCaracteristicas.Count > 0 Then

                Dim _SqlDelete As TDelete = New TDelete(Me._Transaccion.Conexion)

                _SqlDelete.Table = "Caracteristica_x_Articulo"
                _SqlDelete.Where(New TField("Emp_Id"),
                                 OperadoresFiltros.Igual,
                                 New TValue(pCaracteristicas(0).Emp_Id))
                _SqlDelete.Where(New TField("Articulo_Id"),
                                            OperadoresFiltros.Igual,
                                            New TValue(pCaracteristicas(0).Articulo_Id))

                If _SqlDelete.Execute Then

                    Dim _SqlInsert As TInsert = New TInsert(Me._Transaccion.Conexion)

                    For Each tCaracteristica As TRegCaracteristica_x_Articulo In pCaracteristicas

                        ' One TInsert is reused for every row, and Clear runs first so each row's
                        ' columns are set afresh.
                        _SqlInsert.Clear()

                        _SqlInsert.Table = "Caracteristica_x_Articulo"
                        _SqlInsert.Into("Emp_Id", New TValue(tCaracteristica.Emp_Id))
                        _SqlInsert.Into("Articulo_Id", New TValue(tCaracteristica.Articulo_Id))
                        _SqlInsert.Into("CaracterSubGrupoDet_Id", New TValue(tCaracteristica.CaracterSubGrupoDet_Id))
                        _SqlInsert.Into("Usuario_Id", New TValue(tCaracteristica.Usuario_Id))
                        ' The update date is the local time at insert, not a value taken from the
                        ' record.
                        _SqlInsert.Into("Fecha_Ultima_Actualizacion", New TValue(Now))

                        ' Stops at the first failed insert; rows already inserted and the earlier
                        ' delete are not undone here.
                        If Not _SqlInsert.Execute Then
                            _MsgError = _SqlInsert.MSG_Error
                            _Funciono = False

                            Exit For
                        End If

                    Next


                Else
                    ' Only a delete failure is logged here, under the source "Remove"; insert
                    ' failures and exceptions just set _MsgError.
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _SqlDelete.MSG_Error, "Remove")
                    _MsgError = _SqlDelete.MSG_Error
                    _Funciono = False
                End If

            Else
                _MsgError = "No se encontraron características a asociar."
                _Funciono = False
            End If

        Catch ex As Exception
            ' An exception only records its message and makes the method return False.
            _MsgError = ex.Message
            _Funciono = False
        End Try


        Return _Funciono

    End Function

End Class
