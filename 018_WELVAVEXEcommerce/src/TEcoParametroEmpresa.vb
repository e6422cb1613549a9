' Reads and writes a company's e-commerce settings, which the database keeps as one name/value row
' per setting in Eco_Parametro_Empresa, and exposes them as one TRegEcoParametroEmpresa record.
' Load queries the rows for one company, resets every field to a default and then overwrites the
' fields whose names are found. Save replaces the company's whole row set inside one transaction:
' it deletes all rows, then inserts one row per setting. Both report failure by returning False
' and leaving the text in MSG_Error. Option Strict Off lets Object values from DataRow and IIf be
' assigned to String and Boolean fields without explicit casts.
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TEcoParametroEmpresa
    Private _Transaccion As TTransaction
    ''' <summary>
    ''' Shared by Load and Save; Save writes under its Emp_id, so it must be set first, by a
    ''' successful Load or through Param.
    ''' </summary>
    Private _Param As TRegEcoParametroEmpresa
    Private _MsgError As String

    Const pe_Nombre_Casa As String = "Nombre_Casa"
    Const pe_Integracion_LDCOM As String = "Integracion_LDCOM"


    Const pe_Nivel1_Nombre As String = "Nivel1_Nombre"
    Const pe_Nivel2_Nombre As String = "Nivel2_Nombre"
    Const pe_Nivel3_Nombre As String = "Nivel3_Nombre"
    Const pe_Nivel4_Nombre As String = "Nivel4_Nombre"
    ''' <summary>
    ''' Stored text for the Integracion_LDCOM flag, the only setting that is not a plain string.
    ''' </summary>
    Const Valor_Boolean_True As String = "SI"
    Const Valor_Boolean_False As String = "NO"


    Const pe_Orden_Creada As String = "Orden_Creada"
    Const pe_Picking_List As String = "Picking_List"
    Const pe_Facturada As String = "Facturada"
    Const pe_En_Ruta As String = "Ruta"
    Const pe_Entregada As String = "Entregada"
    Public Sub New(pConexion As Acceso_Generico)
        _Transaccion = New TTransaction(pConexion)
        _Param = New TRegEcoParametroEmpresa
    End Sub
    Public Property Param() As TRegEcoParametroEmpresa
        Get
            Return _Param
        End Get
        Set(value As TRegEcoParametroEmpresa)
            _Param = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property
    ''' <summary>
    ''' Returns False on query failure or exception, leaving the reason in MSG_Error.
    ''' </summary>
    Public Function Load(pEmp_id As Integer) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Eco_Parametro_Nombre"))
            Sql.Selected(New TField("A", "Eco_Parametro_Valor"))
            Sql.Selected(New TField("B", "Emp_Nombre"))


            Sql.From(New TFrom("Eco_Parametro_Empresa", "A", True))
            Sql.From(New TFrom("Eco_Empresa", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_id))
            ' This join condition restricts results to companies that exist in Eco_Empresa; a
            ' company with settings but no Eco_Empresa row yields no rows and loads only defaults.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))


            If Sql.Open() Then
                ' Emp_id is set only when the query succeeds, so a failed Load leaves the previous
                ' company's id for Save.
                _Param.Emp_id = pEmp_id
                Load(Sql.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, Sql.MSG_Error, "Load")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Delete-then-insert means every setting in the record is rewritten, including ones still at
    ''' their defaults.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim Sql As New TDelete(_Transaccion.Conexion)
            Sql.Table = "Eco_Parametro_Empresa"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Emp_id))
            If Not Sql.Execute() Then
                Throw New Exception(Sql.MSG_Error)
            End If

            Dim SqlInsert As New TInsert(_Transaccion.Conexion)
            Save(SqlInsert, pe_Nombre_Casa, _Param.Nombre_Casa)


            Save(SqlInsert, pe_Nivel1_Nombre, _Param.Nivel1_Nombre)
            Save(SqlInsert, pe_Nivel2_Nombre, _Param.Nivel2_Nombre)
            Save(SqlInsert, pe_Nivel3_Nombre, _Param.Nivel3_Nombre)
            Save(SqlInsert, pe_Nivel4_Nombre, _Param.Nivel4_Nombre)
            ' Stored as SI or NO so that Load can map it back to a Boolean.
            Save(SqlInsert, pe_Integracion_LDCOM, IIf(_Param.Integracion_LDCOM, Valor_Boolean_True, Valor_Boolean_False))


            Save(SqlInsert, pe_Orden_Creada, _Param.Orden_Creada)
            Save(SqlInsert, pe_Picking_List, _Param.Picking_List)
            Save(SqlInsert, pe_Facturada, _Param.Facturada)
            Save(SqlInsert, pe_En_Ruta, _Param.En_Ruta)
            Save(SqlInsert, pe_Entregada, _Param.Entregada)


            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Undoes the delete if any insert failed, so the company does not end up with a
            ' partial row set.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reuses one TInsert for every setting; Clear drops the previous setting's columns before the
    ''' new ones are added.
    ''' </summary>
    Private Sub Save(pInsert As TInsert, pCampo As String, pValor As String)
        pInsert.Clear()
        pInsert.Table = "Eco_Parametro_Empresa"
        pInsert.Into("Emp_Id", New TValue(_Param.Emp_id))
        pInsert.Into("Eco_Parametro_Nombre", New TValue(pCampo))
        pInsert.Into("Eco_Parametro_Valor", New TValue(pValor))
        ' GETDATE() is passed as a field, not a value, so the timestamp comes from the database
        ' server's clock.
        pInsert.Into("Eco_Parametro_Fec_Actualizacion", New TField("GETDATE()"))
        If Not pInsert.Execute() Then
            ' The setting name is prefixed to the error so MSG_Error shows which insert failed.
            Throw New Exception(pCampo + " " + pInsert.MSG_Error)
        End If
    End Sub

    Private Sub Load(pData As DataTable)
        ' Defaults cover settings with no stored row; for example, if only Nivel1_Nombre is
        ' stored, Nivel2_Nombre still reads Nivel 2.
        _Param.Nombre_Casa = "Casa"
        _Param.Integracion_LDCOM = False

        _Param.Nivel1_Nombre = "Nivel 1"
        _Param.Nivel2_Nombre = "Nivel 2"
        _Param.Nivel3_Nombre = "Nivel 3"
        _Param.Nivel4_Nombre = "Nivel 4"

        _Param.Orden_Creada = "Orden"
        _Param.Picking_List = "Despacho"
        _Param.Facturada = "Facturado"
        _Param.En_Ruta = "En Ruta"
        _Param.Entregada = "Terminado"

        If pData.Rows.Count > 0 Then
            For Each Datos As DataRow In pData.Rows
                ' Unrecognised names are ignored; if a name appears twice, the later row in the
                ' result overwrites the earlier one.
                Select Case Datos.Item("Eco_Parametro_Nombre")
                    Case pe_Nombre_Casa
                        _Param.Nombre_Casa = Datos.Item("Eco_Parametro_Valor")


                    Case pe_Nivel1_Nombre
                        _Param.Nivel1_Nombre = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Nivel2_Nombre
                        _Param.Nivel2_Nombre = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Nivel3_Nombre
                        _Param.Nivel3_Nombre = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Nivel4_Nombre
                        _Param.Nivel4_Nombre = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Integracion_LDCOM
                        ' Only a stored value equal to SI gives True; NO or any other text gives
                        ' False.
                        _Param.Integracion_LDCOM = IIf(Datos.Item("Eco_Parametro_Valor") = Valor_Boolean_True, True, False)

                    Case pe_Orden_Creada
                        _Param.Orden_Creada = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Picking_List
                        _Param.Picking_List = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Facturada
                        _Param.Facturada = Datos.Item("Eco_Parametro_Valor")
                    Case pe_En_Ruta
                        _Param.En_Ruta = Datos.Item("Eco_Parametro_Valor")
                    Case pe_Entregada
                        _Param.Entregada = Datos.Item("Eco_Parametro_Valor")
                End Select
            Next
        End If
    End Sub

End Class
