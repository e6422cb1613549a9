' Reads the Subdocumento_Tipo_Consecutivo table through the TQuery builder and returns its type,
' name and abbreviation columns, either loaded into the manager's data set or as a list of
' TRegSubDocumentoTipoConsecutivo records. The methods come in two families that differ only in
' the destination code they match against SubDoc_Tipo_Destino: _Caja for List and Lista, _Sucursal
' for ListSuc and ListaSuc. In each family, the Boolean loader fills _Data and accepts an optional
' name filter, while the list builder maps rows straight into records. Errors are logged through
' Save_Msg and stored in _MsgError, never rethrown to the caller, so callers must check the return
' value.
Imports System.Data 
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TSubDocumentoTipoConsecutivo
    Inherits TManagerTable


    ''' <summary>
    ''' Current-record holder behind Col; List and ListSuc call its Initialize after every
    ''' successful load.
    ''' </summary>
    Private _Cols As TRegSubDocumentoTipoConsecutivo
    ''' <summary>
    ''' Destination codes compared for equality with SubDoc_Tipo_Destino; they select which subset
    ''' of rows each method family sees.
    ''' </summary>
    Private _Caja As String = "CAJ"
    Private _Sucursal As String = "SUC"


    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        ' Created here so the loaders can call Initialize on it without a separate check.
        _Cols = New TRegSubDocumentoTipoConsecutivo
    End Sub

    Public Property Col() As TRegSubDocumentoTipoConsecutivo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSubDocumentoTipoConsecutivo)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Selects the three columns under the aliases Tipo, Nombre and Abreviatura, restricted to the
    ''' _Caja destination; returns True with rows in _Data, or False with the error in _MsgError.
    ''' </summary>
    Public Overrides Function [List](ByVal Param As ParamFilter) As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "Tipo"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Nombre", "Nombre"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo_Abreviatura", "Abreviatura"))

            oQuery.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))

            oQuery.Where(New TField("A", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue(_Caja))

            ' Only TipoFiltro equal to NombreSubDocumentoTipoCosecutivo adds the Parecido match on
            ' name against Param.Nombre; any other value returns every row with the _Caja
            ' destination.
            Select Case Param.TipoFiltro
                Case TParam.NombreSubDocumentoTipoCosecutivo
                    oQuery.Where(New TField("A", "SubDoc_Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case Else

            End Select

            If oQuery.Open() Then
                ' True when the query succeeded with zero rows, letting callers tell an empty
                ' result (still True) from a failure (False).
                _Eof = (oQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(oQuery.Data)
                _MsgError = ""


                _Cols.Initialize()

                Return True
            Else
                ' Clear and the table swap run only on success, so a failed query leaves the
                ' previously loaded data untouched.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "List")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List without a name filter and builds one record per row from the
    ''' aliased columns.
    ''' </summary>
    Public Function Lista() As List(Of TRegSubDocumentoTipoConsecutivo)
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "Tipo"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Nombre", "Nombre"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo_Abreviatura", "Abreviatura"))

            oQuery.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))

            oQuery.Where(New TField("A", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue(_Caja))

            If oQuery.Open() Then
                If oQuery.RowCount > 0 Then
                    Dim Tipos = (From Detalle In oQuery.Data.Rows
                                Select New TRegSubDocumentoTipoConsecutivo With {.Tipo_Nombre = Detalle("Nombre"), _
                                                                   .Tipo_Abreviatura = Detalle("Abreviatura"), _
                                                                    .Tipo_Consecutivo = Detalle("Tipo")}).ToList()
                    Return Tipos
                Else
                    ' Nothing is returned both here and on error; _MsgError is assigned only on
                    ' the error path.
                    Return Nothing
                End If
            Else
                ' Throwing sends a failed Open into the Catch below, so it is logged and ends as
                ' Nothing like any other exception.
                Throw New Exception(oQuery.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same steps as List but matches the _Sucursal destination; failures are still logged under
    ''' the name "List".
    ''' </summary>
    Public Function ListSuc(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "Tipo"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Nombre", "Nombre"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo_Abreviatura", "Abreviatura"))

            oQuery.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))

            oQuery.Where(New TField("A", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue(_Sucursal))

            Select Case Param.TipoFiltro
                Case TParam.NombreSubDocumentoTipoCosecutivo
                    oQuery.Where(New TField("A", "SubDoc_Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                Case Else

            End Select

            If oQuery.Open() Then
                _Eof = (oQuery.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(oQuery.Data)
                _MsgError = ""


                _Cols.Initialize()

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "List")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same steps as Lista but matches the _Sucursal destination, with the same Nothing result for
    ''' both no rows and errors.
    ''' </summary>
    Public Function ListaSuc() As List(Of TRegSubDocumentoTipoConsecutivo)
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "Tipo"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Nombre", "Nombre"))
            oQuery.Selected(New TField("A", "SubDoc_Tipo_Consecutivo_Abreviatura", "Abreviatura"))

            oQuery.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))

            oQuery.Where(New TField("A", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue(_Sucursal))

            If oQuery.Open() Then
                If oQuery.RowCount > 0 Then
                    Dim Tipos = (From Detalle In oQuery.Data.Rows
                                Select New TRegSubDocumentoTipoConsecutivo With {.Tipo_Nombre = Detalle("Nombre"), _
                                                                   .Tipo_Abreviatura = Detalle("Abreviatura"), _
                                                                    .Tipo_Consecutivo = Detalle("Tipo")}).ToList()
                    Return Tipos
                Else
                    Return Nothing
                End If
            Else
                Throw New Exception(oQuery.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Left empty, so this class copies no loaded row into Col.
    ''' </summary>
    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Returns the constant 1 whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
