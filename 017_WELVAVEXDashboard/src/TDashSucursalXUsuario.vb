' Maintains the Seg_Sucursal_x_Usuario rows that link a company, a user and a branch for the
' dashboard. A caller hands SucursalXRol_Inserta a list of records. It first calls Remove, then
' copies each record into the shared _Cols buffer and calls Insert, which builds a TInsert from
' that buffer on the base class's _Transaccion connection. Every write method reports failure the
' same way: the message goes to Save_Msg and into _MsgError, and the method returns False instead
' of throwing.
Imports System
Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TDashSucursalXUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Declaraciones"
    ''' <summary>
    ''' Shared row buffer: Insert reads its Emp_Id, Usuario_Id and Suc_Id, and SucursalXRol_Inserta
    ''' overwrites those three per list entry, so after a batch it holds the last entry's values.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegSegSucursalXUsuarioDash
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario
#End Region


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


#Region "Propiedades"
    Public Property Col() As WELVAVEX.AccesoTablas.TRegSegSucursalXUsuarioDash
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegSegSucursalXUsuarioDash)
            _Cols = Value
        End Set
    End Property

    Public Property Usuario() As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = Value
        End Set
    End Property
#End Region


#Region "Metodos"
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Seg_Sucursal_x_Usuario"
            Sql.Into("Emp_id", New TValue(_Cols.Emp_Id))
            Sql.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' The update stamp comes from the application's clock at the moment each row is built,
            ' so rows of one batch can carry slightly different times.
            Sql.Into("SxU_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)

            ' Only the table is set; no Where condition is added here before Execute.
            Sql.Table = "Seg_Sucursal_x_Usuario"

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function
#End Region


#Region "Operaciones"

    ''' <summary>
    ''' Returns True for an empty list once Remove succeeds, inserting nothing. On the first failed
    ''' Insert the loop stops by throwing, so later entries are skipped, and nothing in this method
    ''' undoes the Remove or the rows already inserted.
    ''' </summary>
    Function SucursalXRol_Inserta(ByVal pLista As Generic.List(Of TRegSegSucursalXUsuarioDash)) As Boolean
        Try
            If Remove() Then
                For Each fila As TRegSegSucursalXUsuarioDash In pLista
                    _Cols.Emp_Id = fila.Emp_Id
                    _Cols.Suc_Id = fila.Suc_Id
                    _Cols.Usuario_Id = fila.Usuario_Id
                    ' Throwing sends the Insert message through the Catch below, which records it
                    ' again with Save_Msg and returns False.
                    If Not Insert() Then Throw New Exception(Me.MSG_Error)
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


#Region " Carga Datos "
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Returns the highest Suc_Id of the Sucursal table plus one, so a maximum of 7 gives 8. An
    ''' empty table makes MAX return NULL, which gives 1, and a failed query also gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pData As New TQuery(_Transaccion.Conexion)

        pData.Selected(New TMax(New TField("A", "Suc_Id"), "Maximo"))
        pData.From(New TFrom("Sucursal", "A", True))

        If pData.Open Then
            If IsDBNull(pData.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return ((pData.Data.Rows(0)("Maximo") + 1))
            End If
        Else
            Return 1
        End If
    End Function
#End Region


End Class
