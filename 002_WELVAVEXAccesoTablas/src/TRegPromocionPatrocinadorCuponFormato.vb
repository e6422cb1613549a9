' Holds the text of one coupon layout for a promotion: a header, two sections, a footer and an
' image path, plus its Id, the promotion key and an update stamp. Nothing here joins, formats or
' validates the parts; the properties only store them. Initialize resets all five text parts to ""
' and the stamp to 1900-01-01.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Text parts of a coupon format. There is no Initialize, so an unset part is Nothing. VB's &amp;
''' operator treats Nothing as "", but calling .Length on it throws.
''' </summary>
Public Class TRegPromocionPatrocinadorCuponFormato

#Region "Propiedades"

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property


    Private _Cupon_Encabezado As String
    ''' <summary>
    ''' Stored as a raw String with no length or content check. The header, two sections and footer
    ''' are separate fields, and this class never combines them.
    ''' </summary>
    Public Property Cupon_Encabezado() As String
        Get
            Return _Cupon_Encabezado
        End Get
        Set(ByVal Value As String)
            _Cupon_Encabezado = Value
        End Set
    End Property

    Private _Cupon_Seccion1 As String
    Public Property Cupon_Seccion1() As String
        Get
            Return _Cupon_Seccion1
        End Get
        Set(ByVal Value As String)
            _Cupon_Seccion1 = Value
        End Set
    End Property

    Private _Cupon_Seccion2 As String
    Public Property Cupon_Seccion2() As String
        Get
            Return _Cupon_Seccion2
        End Get
        Set(ByVal Value As String)
            _Cupon_Seccion2 = Value
        End Set
    End Property

    Private _Cupon_PiePagina As String
    Public Property Cupon_PiePagina() As String
        Get
            Return _Cupon_PiePagina
        End Get
        Set(ByVal Value As String)
            _Cupon_PiePagina = Value
        End Set
    End Property

    ''' <summary>
    ''' Same name as TRegImagenxPromocion.Cupon_Imagen_Path. Nothing in either class links the two
    ''' values.
    ''' </summary>
    Private _Cupon_Imagen_Path As String
    Public Property Cupon_Imagen_Path() As String
        Get
            Return _Cupon_Imagen_Path
        End Get
        Set(ByVal Value As String)
            _Cupon_Imagen_Path = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

#End Region

    ' Members part 011 (TPromocionPatrocinadorCuponFormato) reads and writes.
    Public Sub Initialize()
        ' After Initialize every text part is "", so for example Cupon_Encabezado.Length returns 0
        ' instead of throwing.
        _Id = 0
        _Promocion_Id = 0
        _Cupon_Encabezado = ""
        _Cupon_Seccion1 = ""
        _Cupon_Seccion2 = ""
        _Cupon_PiePagina = ""
        ' Reset to "", not Nothing; nothing here checks that a path, once set, points to an
        ' existing file.
        _Cupon_Imagen_Path = ""
        ' 1900-01-01 midnight, unlike the Date.MinValue that a never-initialized instance holds.
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
