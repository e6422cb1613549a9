' Reads and rewrites the display order of content sections kept in the Eco_Contenido_Orden table,
' scoped to one Emp_Id and Suc_Id pair. Lista takes that pair from the Col record and maps each
' matching row to a TRegEcoEsquemaSeccion. ModifyEsquema takes the pair from the first item of the
' list it receives, sets the order of every row in that scope to zero, then writes each item's
' order back by its Id. Both run on the connection of the inherited _Transaccion and put caught
' errors in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoEsquemaSeccion
    Inherits TManagerTable

#Region " Detalle del Objeto "

    ''' <summary>
    ''' Holds the filter values for Lista, which reads only Emp_Id and Suc_Id from it, so both must
    ''' be set before calling it.
    ''' </summary>
    Dim _Cols As New TRegEcoEsquemaSeccion
    Public Property Col() As TRegEcoEsquemaSeccion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegEcoEsquemaSeccion)
            _Cols = Value
        End Set
    End Property


#End Region

#Region " Constructores "

    Public Sub New(ByVal pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

#End Region

#Region " Operaciones con la BD "

    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function


    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Function Lista() As List(Of TRegEcoEsquemaSeccion)
        Try
            Dim QLista As New TQuery(_Transaccion.Conexion)
            QLista.Selected(New TField("A", "Contenido_Orden_Id"))
            QLista.Selected(New TField("A", "Contenido_Orden_Orden"))
            QLista.Selected(New TField("A", "Contenido_Orden_Tipo"))
            QLista.Selected(New TField("A", "Contenido_Orden_Nombre"))

            QLista.From(New TFrom("Eco_Contenido_Orden", "A", True))

            QLista.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QLista.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            ' Nothing stands for both a query that fails to open and a scope with no rows; an
            ' empty list is never returned.
            If QLista.Open Then
                If QLista.RowCount > 0 Then
                    Dim oLista As New List(Of TRegEcoEsquemaSeccion)
                    ' CInt and CStr throw on a DBNull column, which lands in the catch and yields
                    ' Nothing for the whole list. Emp_Id, Suc_Id and Usuario_Id are left unset on
                    ' the returned items.
                    oLista = (From Item As DataRow In QLista.Data.Rows Select
                                     New TRegEcoEsquemaSeccion With {.Id = CInt(Item.Item("Contenido_Orden_Id")),
                                                                    .Orden = CInt(Item.Item("Contenido_Orden_Orden")),
                                                                    .Nombre = CStr(Item.Item("Contenido_Orden_Nombre")),
                                                                    .Tipo = CInt(Item.Item("Contenido_Orden_Tipo"))}).ToList
                    Return oLista
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function ModifyEsquema(ByVal pListaEsquema As List(Of TRegEcoEsquemaSeccion)) As Boolean
        Try
            If IsNothing(pListaEsquema) Then
                _MsgError = "No se realizó la actualización del orden en las secciones ya que se produjo un error en el servidor al actualizar la información."
                _MsgError &= " El objeto es nothing."
                Return False
            End If

            If pListaEsquema.Count = 0 Then
                _MsgError = "No se realizó la actualización del orden en las secciones ya que se produjo un error en el servidor al actualizar la información."
                _MsgError &= " El objeto no contiene filas."
                Return False
            End If

            ' Every item is taken to share the first item's company and branch; the others' Emp_Id
            ' and Suc_Id are never read, so each update matches its Id only inside this first
            ' scope.
            Dim pEmpID As Integer = pListaEsquema(0).Emp_Id
            Dim pSucID As Integer = pListaEsquema(0).Suc_Id

            Dim cmd As New TUpdate(_Transaccion.Conexion)
            cmd.Table = "Eco_Contenido_Orden"
            ' This first pass sets every row in the scope to order 0, so a section missing from
            ' the list ends with order 0 instead of its previous position.
            cmd.SetValue("Contenido_Orden_Orden", New TValue(0))


            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
            cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucID))
            If Not cmd.Execute Then
                Throw New Exception(cmd.MSG_Error)
            End If
            ' The command is cleared after each execute and its table and filters are set again,
            ' so each row's update starts from an empty command.
            cmd.Clear()

            For Each Item In pListaEsquema
                cmd.Table = "Eco_Contenido_Orden"

                cmd.SetValue("Contenido_Orden_Orden", New TValue(Item.Orden))
                cmd.SetValue("Contenido_Orden_Usuario_Id", New TValue(Item.Usuario_Id))
                cmd.SetValue("Contenido_Orden_Fec_Actualizacion", New TField("GETDATE()"))

                cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpID))
                cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucID))
                cmd.Where(New TField("Contenido_Orden_Id"), OperadoresFiltros.Igual, New TValue(Item.Id))

                ' Any failed update ends the loop at that item and returns False with the message
                ' in _MsgError; items before it, and the zero reset, have already run.
                If Not cmd.Execute Then
                    Throw New Exception(cmd.MSG_Error)
                End If
                cmd.Clear()
            Next

            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " OTRAS OPERACIONES DEL OBJETO "

#End Region

#Region " Auxiliares "

    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Returns 0, since this class never inserts rows that would need a new identity value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

#End Region

#Region " Propiedades "

#End Region

End Class
