' Builds SQL text for several business calculations out of smaller expression objects and renders
' it for the chosen database. Each class assembles its sub-expressions once in its constructor and
' keeps them in private fields. Fx(BD) walks those sub-expressions and returns the bare
' expression. Value(BD) appends a space and the column alias held in the inherited _NameCampo.
' Where the dialect matters, TipoBaseDatos.MSSQL gets the '+' string join and any other value gets
' '||'. Constructors without an alias store an empty one, so Value then ends in a trailing space.
#Region "TNumDocumento"

''' <summary>
''' Joins three columns into one text with a dash between each part. Each column is converted to
''' text first, so the MSSQL '+' concatenates instead of adding numbers.
''' </summary>
Public Class TNumDocumento
    Inherits TExpFunctions

#Region "Atributos"

    ''' <summary>
    ''' Each part is a TField wrapped in TConvertToString, built once here and reused by every Fx
    ''' call.
    ''' </summary>
    Private _Suc_id As TConvertToString
    Private _Caja_id As TConvertToString
    Private _Doc_id As TConvertToString

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias_suc As String, ByVal pSuc_id As String, ByVal pAlias_caja As String, ByVal pCaja_id As String, _
                 ByVal pAlias_Doc As String, ByVal pDoc_id As String, ByVal pNombreCampo As String)
        MyBase.New()
        _Suc_id = New TConvertToString(New TField(pAlias_suc, pSuc_id))
        _Caja_id = New TConvertToString(New TField(pAlias_caja, pCaja_id))
        _Doc_id = New TConvertToString(New TField(pAlias_Doc, pDoc_id))
        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pAlias_suc As String, ByVal pSuc_id As String, ByVal pAlias_caja As String, ByVal pCaja_id As String, _
                 ByVal pAlias_Doc As String, ByVal pDoc_id As String)
        MyBase.New()
        _Suc_id = New TConvertToString(New TField(pAlias_suc, pSuc_id))
        _Caja_id = New TConvertToString(New TField(pAlias_caja, pCaja_id))
        _Doc_id = New TConvertToString(New TField(pAlias_Doc, pDoc_id))
        _NameCampo = ""
    End Sub


    ''' <summary>
    ''' Fx gives the bare expression for nesting inside other expressions; Value adds the alias
    ''' after a space for use in a select list.
    ''' </summary>
    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        ' For a row whose three columns hold 1, 2 and 345, both branches yield the text '1-2-345';
        ' only the join operator differs between dialects.
        If BD = TipoBaseDatos.MSSQL Then
            Fx = _Suc_id.Fx(BD) + " + '-' + " + _Caja_id.Fx(BD) + " + '-' + " + _Doc_id.Fx(BD)
        Else
            Fx = _Suc_id.Fx(BD) + " || '-' || " + _Caja_id.Fx(BD) + " || '-' || " + _Doc_id.Fx(BD)
        End If
    End Function

#End Region

End Class

#End Region

#Region "TFormatIDNombre"

''' <summary>
''' Renders an id column and a name column taken from the same table alias as one text joined by a
''' dash, so 7 and 'Norte' become '7-Norte'.
''' </summary>
Public Class TFormatIDNombre
    Inherits TExpFunctions

#Region "Atributos"

    Private _Id As TConvertToString
    Private _Nombre As TConvertToString

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias As String, ByVal pId As String, ByVal pNombre As String, ByVal pNombreCampo As String)
        MyBase.New()
        _Id = New TConvertToString(New TField(pAlias, pId))
        _Nombre = New TConvertToString(New TField(pAlias, pNombre))
        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pAlias As String, ByVal pId As String, ByVal pNombre As String)
        MyBase.New()
        _Id = New TConvertToString(New TField(pAlias, pId))
        _Nombre = New TConvertToString(New TField(pAlias, pNombre))
        _NameCampo = ""
    End Sub


    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        If BD = TipoBaseDatos.MSSQL Then
            Fx = _Id.Fx(BD) + " + '-' + " + _Nombre.Fx(BD)
        Else
            Fx = _Id.Fx(BD) + " || '-' || " + _Nombre.Fx(BD)
        End If
    End Function

#End Region


End Class

#End Region

#Region "TFactorMenudeo"

''' <summary>
''' Wraps a single division, value divided by factor, whose operands may be literals, column
''' references or any TExpSimples the caller builds.
''' </summary>
Public Class TFactorMenudeo
    Inherits TExpFunctions

#Region "Atributos"

    Private _OperacionMenudeo As TExpOperation

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Literal form: the Double and the Integer become TValue operands, so 12.5 and 6 are written
    ''' as 12.5 and 6 whatever decimal separator the culture uses.
    ''' </summary>
    Public Sub New(ByVal pValor As Double, ByVal pFactor As Integer, ByVal pNombreCampo As String)
        MyBase.New()

        ' The alias is handed to the TExpOperation and also kept in _NameCampo. Fx returns the
        ' operation's Fx rather than its Value, so the alias still appears only once when Value is
        ' called.
        _OperacionMenudeo = New TExpOperation(New TValue(pValor), OperacionExp.Div, New TValue(pFactor), pNombreCampo)

        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pValor As Double, ByVal pFactor As Integer)
        MyBase.New()

        _OperacionMenudeo = New TExpOperation(New TValue(pValor), OperacionExp.Div, New TValue(pFactor), "")

        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pAlias_Valor As String, ByVal pValor As String, ByVal pAlias_Factor As String, ByVal pFactor As String, ByVal pNombreCampo As String)
        MyBase.New()

        _OperacionMenudeo = New TExpOperation(New TField(pAlias_Valor, pValor), OperacionExp.Div, New TField(pAlias_Factor, pFactor), pNombreCampo)

        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pAlias_Valor As String, ByVal pValor As String, ByVal pAlias_Factor As String, ByVal pFactor As String)
        MyBase.New()

        _OperacionMenudeo = New TExpOperation(New TField(pAlias_Valor, pValor), OperacionExp.Div, New TField(pAlias_Factor, pFactor), "")

        _NameCampo = ""
    End Sub

    Public Sub New(ByVal pValor As TExpSimples, ByVal pFactor As TExpSimples, ByVal pNombreCampo As String)
        MyBase.New()

        _OperacionMenudeo = New TExpOperation(pValor, OperacionExp.Div, pFactor, pNombreCampo)

        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pValor As TExpSimples, ByVal pFactor As TExpSimples)
        MyBase.New()

        _OperacionMenudeo = New TExpOperation(pValor, OperacionExp.Div, pFactor, "")

        _NameCampo = ""
    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        Return _OperacionMenudeo.Fx(BD)
    End Function

#End Region

End Class

#End Region

#Region "TCostoNetoCompras"

''' <summary>
''' Computes a net cost from a gross cost column after two successive percentage reductions. The
''' pDesc column is applied first, then the pProntoPago column is applied to the already reduced
''' cost.
''' </summary>
Public Class TCostoNetoCompras
    Inherits TExpFunctions

#Region "Atributos"

    Private _OperacionCN As TExpOperation

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias_CostoBruto As String, ByVal pCostoBruto As String, ByVal pAlias_ProntoPago As String, ByVal pProntoPago As String, ByVal pAlias_Desc As String, ByVal pDesc As String, ByVal pNombreCampo As String)
        MyBase.New()
        ' Steps: lDescuento = cost * desc / 100, lCostoConDesc = cost - lDescuento, lProntoPago =
        ' lCostoConDesc * pp / 100, and the result is lCostoConDesc - lProntoPago. With cost 200,
        ' desc 10 and pp 5 this gives 200 - 20 = 180, then 180 - 9 = 171.
        Dim lMultDesc As New TExpOperation(New TField(pAlias_CostoBruto, pCostoBruto), OperacionExp.Mult, New TField(pAlias_Desc, pDesc))
        Dim lDescuento As New TExpOperation(lMultDesc, OperacionExp.Div, New TValue(100))
        Dim lCostoConDesc As New TExpOperation(New TField(pAlias_CostoBruto, pCostoBruto), OperacionExp.Resta, lDescuento)
        Dim lMultProntoPago As New TExpOperation(lCostoConDesc, OperacionExp.Mult, New TField(pAlias_ProntoPago, pProntoPago))
        Dim lProntoPago As New TExpOperation(lMultProntoPago, OperacionExp.Div, New TValue(100))
        ' lCostoConDesc sits in two places of the tree, so its SQL text is written twice in the
        ' output. How each nested operation is bracketed is decided by TExpOperation.
        _OperacionCN = New TExpOperation(lCostoConDesc, OperacionExp.Resta, lProntoPago, pNombreCampo)

        _NameCampo = pNombreCampo

    End Sub

    ''' <summary>
    ''' Builds the same operation tree as the constructor above, with no alias.
    ''' </summary>
    Public Sub New(ByVal pAlias_CostoBruto As String, ByVal pCostoBruto As String, ByVal pAlias_ProntoPago As String, ByVal pProntoPago As String, ByVal pAlias_Desc As String, ByVal pDesc As String)
        MyBase.New()
        Dim lMultDesc As New TExpOperation(New TField(pAlias_CostoBruto, pCostoBruto), OperacionExp.Mult, New TField(pAlias_Desc, pDesc))
        Dim lDescuento As New TExpOperation(lMultDesc, OperacionExp.Div, New TValue(100))
        Dim lCostoConDesc As New TExpOperation(New TField(pAlias_CostoBruto, pCostoBruto), OperacionExp.Resta, lDescuento)
        Dim lMultProntoPago As New TExpOperation(lCostoConDesc, OperacionExp.Mult, New TField(pAlias_ProntoPago, pProntoPago))
        Dim lProntoPago As New TExpOperation(lMultProntoPago, OperacionExp.Div, New TValue(100))
        _OperacionCN = New TExpOperation(lCostoConDesc, OperacionExp.Resta, lProntoPago, "")

        _NameCampo = ""

    End Sub

    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Return Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        Return _OperacionCN.Fx(BD)
    End Function

#End Region

End Class

#End Region

#Region "TCostoUnitarioInv"

''' <summary>
''' Gives an inventory value as a cost column times the quantity column, choosing the cost column
''' from the numeric mode passed in.
''' </summary>
Public Class TCostoUnitarioInv
    Inherits TExpFunctions

#Region "Atributos"

    Private _Costo_Actual As TField
    Private _Ultimo_Costo As TField
    Private _Existencia As TField
    ''' <summary>
    ''' The mode is kept as the text produced by CStr; Fx compares it with 1 and 2.
    ''' </summary>
    Private _Tipo_Costeo As String

#End Region

#Region "Metodos"

    Public Sub New(ByVal pAlias_Costo_Actual As String, ByVal pCosto_Actual As String, ByVal pAlias_Ultimo_Costo As String, ByVal pUltimo_Costo As String, _
                   ByVal pAlias_Existencia As String, ByVal pExistencia As String, ByVal pTipoCosteo As Integer, ByVal pNombreCampo As String)
        MyBase.New()
        _Costo_Actual = New TField(pAlias_Costo_Actual, pCosto_Actual)
        _Ultimo_Costo = New TField(pAlias_Ultimo_Costo, pUltimo_Costo)
        _Existencia = New TField(pAlias_Existencia, pExistencia)
        _Tipo_Costeo = CStr(pTipoCosteo)

        _NameCampo = pNombreCampo
    End Sub

    Public Sub New(ByVal pAlias_Costo_Actual As String, ByVal pCosto_Actual As String, ByVal pAlias_Ultimo_Costo As String, ByVal pUltimo_Costo As String, _
                   ByVal pAlias_Existencia As String, ByVal pExistencia As String, ByVal pTipoCosteo As Integer)
        MyBase.New()
        _Costo_Actual = New TField(pAlias_Costo_Actual, pCosto_Actual)
        _Ultimo_Costo = New TField(pAlias_Ultimo_Costo, pUltimo_Costo)
        _Existencia = New TField(pAlias_Existencia, pExistencia)
        _Tipo_Costeo = CStr(pTipoCosteo)

        _NameCampo = ""
    End Sub


    Public Overrides Function Value(ByVal BD As TipoBaseDatos) As String
        Value = Fx(BD) + " " + _NameCampo
    End Function
    Public Overrides Function Fx(ByVal BD As TipoBaseDatos) As String
        ' Mode 1 multiplies _Costo_Actual by _Existencia, and mode 2 uses _Ultimo_Costo instead.
        ' Any other mode returns an empty string, so Value then yields only a space and the alias.
        If _Tipo_Costeo = 1 Then
            Return _Costo_Actual.Fx(BD) + "*" + _Existencia.Fx(BD)
        ElseIf _Tipo_Costeo = 2 Then
            Return _Ultimo_Costo.Fx(BD) + "*" + _Existencia.Fx(BD)
        Else
            Return ""
        End If

    End Function
#End Region

    Private Enum TipoCoste
        CostoPromedio = 0
        UltimoCosto = 1
    End Enum

End Class

#End Region
