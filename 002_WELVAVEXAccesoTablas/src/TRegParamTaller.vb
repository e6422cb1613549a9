' Holds the setup of one Taller within an Empresa. It keeps ids and names for both, a
' Sucursal_Base, Bodega_Repuestos and Bodega_Reparados, Movimiento_Garantia, and default
' Categoria, Subcategoria and Marca ids. All fields are Protected Integers or strings behind plain
' get/set properties, with no validation and no reset routine, so every id reads 0 and each name
' reads Nothing until assigned.
Namespace WELVAVEX.AccesoTablas
Public Class TRegParamTaller

#Region "Variables"
    Protected _Empresa As Integer
    Protected _Taller As Integer
    Protected _Empresa_Nombre As String
    Protected _Taller_Nombre As String
    ''' <summary>
    ''' The field is _Suc_Base but the property is Sucursal_Base, so name-based mapping must use the
    ''' property name.
    ''' </summary>
    Protected _Suc_Base As Integer
    ''' <summary>
    ''' The two bodega ids are separate Integers, and nothing here stops them from holding the same
    ''' value.
    ''' </summary>
    Protected _Bodega_Repuestos As Integer
    Protected _Bodega_Reparados As Integer
    Protected _Movimiento_Garantia As Integer

    ''' <summary>
    ''' The three defaults are independent Integers. The class does not check that the subcategory
    ''' fits the category, and 0 also means the value was never set.
    ''' </summary>
    Protected _Categoria_Default As Integer
    Protected _Subcategoria_Default As Integer
    Protected _Marca_Default As Integer
#End Region

#Region "Propiedades"
    Public Property Empresa() As Integer
        Get
            Return _Empresa
        End Get
        Set(ByVal Value As Integer)
            _Empresa = Value
        End Set
    End Property
    Public Property Taller() As Integer
        Get
            Return _Taller
        End Get
        Set(ByVal Value As Integer)
            _Taller = Value
        End Set
    End Property
    Public Property Empresa_Nombre() As String
        Get
            Return _Empresa_Nombre
        End Get
        Set(ByVal Value As String)
            _Empresa_Nombre = Value
        End Set
    End Property
    Public Property Taller_Nombre() As String
        Get
            Return _Taller_Nombre
        End Get
        Set(ByVal Value As String)
            _Taller_Nombre = Value
        End Set
    End Property
    Public Property Sucursal_Base() As Integer
        Get
            Return _Suc_Base
        End Get
        Set(ByVal Value As Integer)
            _Suc_Base = Value
        End Set
    End Property
    Public Property Bodega_Repuestos() As Integer
        Get
            Return _Bodega_Repuestos
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Repuestos = Value
        End Set
    End Property
    Public Property Bodega_Reparados() As Integer
        Get
            Return _Bodega_Reparados
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Reparados = Value
        End Set
    End Property
    Public Property Categoria_Default() As Integer
        Get
            Return _Categoria_Default
        End Get
        Set(ByVal Value As Integer)
            _Categoria_Default = Value
        End Set
    End Property
    Public Property Subcategoria_Default() As Integer
        Get
            Return _Subcategoria_Default
        End Get
        Set(ByVal Value As Integer)
            _Subcategoria_Default = Value
        End Set
    End Property
    Public Property Marca_Default() As Integer
        Get
            Return _Marca_Default
        End Get
        Set(ByVal Value As Integer)
            _Marca_Default = Value
        End Set
    End Property

    Public Property Movimiento_Garantia() As Integer
        Get
            Return _Movimiento_Garantia
        End Get
        Set(ByVal Value As Integer)
            _Movimiento_Garantia = Value
        End Set
    End Property
#End Region

End Class
End Namespace
