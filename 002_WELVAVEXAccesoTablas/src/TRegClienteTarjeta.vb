' Holds one saved card row for a customer: company, customer, detail and card ids, a holder name,
' a type, and the number, expiry and code as free text. Properties pass values straight through to
' private fields, so nothing here formats, masks or validates the card data. Initialize clears the
' ids to 0 and the texts to empty, and stamps today's date as the last update.
Imports System
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Card saved for a customer, with its number, expiry and code kept as text.
''' </summary>
Public Class TRegClienteTarjeta
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Int64 here, wider than the Integer Cliente_Id in TRegDescuentoVentaCliente. A value above
    ''' 2,147,483,647 fits in this field but not in that one.
    ''' </summary>
    Private _Cliente_Id As Int64
    Private _Tarjeta_Detalle_Id As Integer
    Private _Tarjeta_Id As Integer
    Private _Nombre As String
    Private _Tipo As String
    ''' <summary>
    ''' Card number held as text, which keeps leading zeros and any separators exactly as given.
    ''' </summary>
    Private _Numero As String
    Private _Vence As String
    ''' <summary>
    ''' Code held as text and returned unchanged.
    ''' </summary>
    Private _Codigo As String
    ''' <summary>
    ''' DateTime.MinValue on a new instance; today's date after Initialize.
    ''' </summary>
    Private _Fec_Ult_Actualizacion As DateTime

	Public Property Emp_Id() As Integer
		Get
			Return Me._Emp_Id
		End Get
		Set(ByVal value As Integer)
			Me._Emp_Id = value
		End Set
	End Property

    Public Property Cliente_Id() As Int64
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal value As Int64)
            Me._Cliente_Id = value
        End Set
    End Property

    Public Property Tarjeta_Detalle_Id() As Integer
        Get
            Return Me._Tarjeta_Detalle_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tarjeta_Detalle_Id = value
        End Set
    End Property


    Public Property Tarjeta_Id() As Integer
        Get
            Return Me._Tarjeta_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tarjeta_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property

	Public Property Numero() As String
		Get
			Return Me._Numero
		End Get
		Set(ByVal value As String)
			Me._Numero = value
		End Set
	End Property


    ''' <summary>
    ''' Text, so no date format is enforced here.
    ''' </summary>
    Public Property Vence() As String
        Get
			Return Me._Vence
        End Get
		Set(ByVal value As String)
			Me._Vence = value
		End Set
	End Property

	Public Property Codigo() As String
		Get
			Return Me._Codigo
		End Get
		Set(ByVal value As String)
			Me._Codigo = value
		End Set
	End Property

	Public Property Fec_Ult_Actualizacion() As DateTime
		Get
			Return Me._Fec_Ult_Actualizacion
		End Get
		Set(ByVal value As DateTime)
			Me._Fec_Ult_Actualizacion = value
		End Set
    End Property

    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get
        Set(ByVal value As String)
            Me._Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other records, the update date resets to today at midnight, not 1900-01-01;
    ''' called at 14:35 it stores the same day at 00:00.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Cliente_Id = 0
        Me._Tarjeta_Detalle_Id = 0
        Me._Tarjeta_Id = 0
        Me._Nombre = ""
		' The texts become empty rather than Nothing, so string methods can be called on them
		' after a reset.
		Me._Numero = ""
		Me._Vence = ""
		Me._Codigo = ""
        Me._Tipo = ""
        Me._Fec_Ult_Actualizacion = New Date(Now.Year, Now.Month, Now.Day)
    End Sub

End Class
End Namespace
