' Holds one Prefactura_Web_Bitacora record: Long ids for Cliente_Id, Usuario_Id, Vendedor_Id and
' Prefactura_Id, integer Emp_Id and Suc_Id, the Inicia and Finaliza dates, and two text fields.
' Properties pass values straight to their fields with no checks, so nothing requires Finaliza to
' fall after Inicia. Initialize resets all ten fields, using 1900/01/01 for both dates and empty
' strings for the text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefactura_Web_Bitacora
    Dim _Emp_Id As Integer
    Dim _Suc_Id As Integer
    ''' <summary>
    ''' These ids are Long while Emp_Id and Suc_Id are Integer; copying a Long above the Int32 range
    ''' into those keys through implicit conversion throws OverflowException.
    ''' </summary>
    Dim _Cliente_Id As Long
    Dim _Usuario_Id As Long
    Dim _Vendedor_Id As Long
    Dim _Inicia As Date
    Dim _Finaliza As Date
    Dim _Prefactura_Id As Long
    Dim _Cliente_Nombre As String
    Dim _Comentario As String

    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Cliente_Id As Long
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal value As Long)
            _Cliente_Id = value
        End Set
    End Property

    Public Property Usuario_Id As Long
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(ByVal value As Long)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Vendedor_Id As Long
        Get
            Vendedor_Id = _Vendedor_Id
        End Get
        Set(ByVal value As Long)
            _Vendedor_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Inicia and Finaliza are independent; after Initialize, Finaliza minus Inicia is zero, while
    ''' on a new instance both are Date.MinValue.
    ''' </summary>
    Public Property Inicia As Date
        Get
            Inicia = _Inicia
        End Get
        Set(ByVal value As Date)
            _Inicia = value
        End Set
    End Property

    Public Property Finaliza As Date
        Get
            Finaliza = _Finaliza
        End Get
        Set(ByVal value As Date)
            _Finaliza = value
        End Set
    End Property

    Public Property Prefactura_Id As Long
        Get
            Prefactura_Id = _Prefactura_Id
        End Get
        Set(ByVal value As Long)
            _Prefactura_Id = value
        End Set
    End Property

    Public Property Comentario As String
        Get
            Comentario = _Comentario
        End Get
        Set(ByVal value As String)
            _Comentario = value
        End Set
    End Property

    Public Property Cliente_Nombre As String
        Get
            Cliente_Nombre = _Cliente_Nombre
        End Get
        Set(ByVal value As String)
            _Cliente_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Fields are reset in a different order from their declarations, with Vendedor_Id near the
    ''' end; the order has no effect because each assignment stands alone.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        _Inicia = "1900/01/01"
        _Finaliza = "1900/01/01"
        _Prefactura_Id = 0
        _Comentario = ""
        _Vendedor_Id = 0
        _Cliente_Nombre = ""
    End Sub
End Class
End Namespace
