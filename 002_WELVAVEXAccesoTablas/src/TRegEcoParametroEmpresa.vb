' Holds settings keyed by Emp_id: a Nombre_Casa, the Integracion_LDCOM switch, display names for
' four Nivel levels and five order-state strings. Fields are Protected so a derived class can use
' them directly, and properties pass values through unchanged. There is no Initialize, so the
' strings start as Nothing and the Boolean as False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoParametroEmpresa
    ''' <summary>
    ''' Backs Emp_id. A derived class reaches it under the name _Empresa, not Emp_id.
    ''' </summary>
    Protected _Empresa As Integer
    Protected _Nombre_Casa As String
    Protected _Integracion_LDCOM As Boolean
    Protected _Nivel1_Nombre As String
    Protected _Nivel2_Nombre As String
    Protected _Nivel3_Nombre As String
    ''' <summary>
    ''' Nivel4_Nombre has no counterpart in the Nivel1 to Nivel3 record classes, which each carry at
    ''' most three level ids.
    ''' </summary>
    Protected _Nivel4_Nombre As String
    ''' <summary>
    ''' Orden_Creada, Picking_List, Facturada, En_Ruta and Entregada are five independent Strings.
    ''' Nothing here orders them or enforces a sequence between them.
    ''' </summary>
    Protected _Orden_Creada As String
    Protected _Picking_List As String
    Protected _Facturada As String
    Protected _En_Ruta As String
    Protected _Entregada As String

	Public Property Emp_id() As Integer
		Get
			Return _Empresa
		End Get
		Set(ByVal value As Integer)
			_Empresa = value
		End Set
    End Property

    Public Property Nombre_Casa() As String
        Get
            Return _Nombre_Casa
        End Get
        Set(ByVal value As String)
            _Nombre_Casa = value
        End Set
    End Property

    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property

    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property

    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property

    Public Property Nivel4_Nombre() As String
        Get
            Return _Nivel4_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel4_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' This Boolean reads False until set. TRegEcoParametro keeps its own Validad_Existencia_LDCOM
    ''' flag, and the two classes do not share it.
    ''' </summary>
    Public Property Integracion_LDCOM() As Boolean
        Get
            Return _Integracion_LDCOM
        End Get
        Set(ByVal value As Boolean)
            _Integracion_LDCOM = value
        End Set
    End Property

    Public Property Orden_Creada() As String
        Get
            Return _Orden_Creada
        End Get
        Set(ByVal value As String)
            _Orden_Creada = value
        End Set
    End Property

    Public Property Picking_List() As String
        Get
            Return _Picking_List
        End Get
        Set(ByVal value As String)
            _Picking_List = value
        End Set
    End Property

    Public Property Facturada() As String
        Get
            Return _Facturada
        End Get
        Set(ByVal value As String)
            _Facturada = value
        End Set
    End Property

    Public Property En_Ruta() As String
        Get
            Return _En_Ruta
        End Get
        Set(ByVal value As String)
            _En_Ruta = value
        End Set
    End Property

    Public Property Entregada() As String
        Get
            Return _Entregada
        End Get
        Set(ByVal value As String)
            _Entregada = value
        End Set
    End Property

End Class
End Namespace
