' Defines three plain data holders for web order status: two header shapes with the same eleven
' fields, one of which also carries a DataSet of detail rows, and one detail-line shape with its
' own branch, cash box, document, provider, agency and user ids. Each property's getter and setter
' only read and write one private field, so no value is checked, converted or derived from
' another. None of the classes has a constructor, so a new instance holds 0, Nothing and the Date
' default until its Initialize is called. Initialize then writes fixed resting values in place: 0
' for numbers, "" for text, 1 January 1900 for dates and Nothing for Detalle.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

#Region "Documentos de Venta"

    ''' <summary>
    ''' Status header of one web order, tied to Prefactura_id and to a branch. The fields only store
    ''' values; no id is checked.
    ''' </summary>
    Public Class TRegPedido_Web_Estatus
        ''' <summary>
        ''' Each property here passes straight through to the private field of the same name with a
        ''' leading underscore; a set never checks range or sign, so 0 or a negative id is stored as
        ''' given.
        ''' </summary>
        Public Property Emp_id() As Integer
            Get
                Return _Emp_id
            End Get
            Set(ByVal value As Integer)
                _Emp_id = value
            End Set
        End Property
        Public Property Suc_id() As Integer
            Get
                Return _Suc_id
            End Get
            Set(ByVal value As Integer)
                _Suc_id = value
            End Set
        End Property
        ''' <summary>
        ''' Prefactura_id and Pedidoweb_id are Long while Emp_id and Suc_id are Integer, so copying
        ''' an order id into an Integer variable needs a conversion that overflows for values above
        ''' 2,147,483,647.
        ''' </summary>
        Public Property Prefactura_id() As Long
            Get
                Return _Prefactura_id
            End Get
            Set(ByVal value As Long)
                _Prefactura_id = value
            End Set
        End Property
        Public Property Pedidoweb_id() As Long
            Get
                Return _Pedidoweb_id
            End Get
            Set(ByVal value As Long)
                _Pedidoweb_id = value
            End Set
        End Property
        ''' <summary>
        ''' Pedidoweb_Suc_id is held apart from Suc_id, so the two branch ids can differ.
        ''' </summary>
        Public Property Pedidoweb_Suc_id() As Integer
            Get
                Return _Pedidoweb_Suc_id
            End Get
            Set(ByVal value As Integer)
                _Pedidoweb_Suc_id = value
            End Set
        End Property
        ''' <summary>
        ''' Cliente_Id is Long, wider than the Integer Cliente_Id in TRegTallerArticulo.
        ''' </summary>
        Public Property Cliente_Id() As Long
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Long)
                _Cliente_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Estado_id is a bare number: the class holds no list of valid states and does not touch
        ''' Fec_Ult_Actualizacion when the state changes, so keeping that date current is left to
        ''' the caller.
        ''' </summary>
        Public Property Estado_id() As Integer
            Get
                Return _Estado_id
            End Get
            Set(ByVal value As Integer)
                _Estado_id = value
            End Set
        End Property
        ''' <summary>
        ''' Before Initialize runs, Fecha and Fec_Ult_Actualizacion hold the Date default of 1
        ''' January 0001 at midnight, not 1900, so a test that treats 1900 as "no date" only holds
        ''' on initialized instances.
        ''' </summary>
        Public Property Fecha() As Date
            Get
                Return _Fecha
            End Get
            Set(ByVal value As Date)
                _Fecha = value
            End Set
        End Property
        ''' <summary>
        ''' Cantidad_Lineas is a stored count. Nothing in this class ties it to any rows.
        ''' </summary>
        Public Property Cantidad_Lineas() As Long
            Get
                Return _Cantidad_Lineas
            End Get
            Set(ByVal value As Long)
                _Cantidad_Lineas = value
            End Set
        End Property
        Public Property Fec_Ult_Actualizacion() As Date
            Get
                Return _Fec_Ult_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Ult_Actualizacion = value
            End Set
        End Property
        ''' <summary>
        ''' Observacion is Nothing on a new instance and becomes "" only after Initialize, so string
        ''' calls on it without a Nothing check rely on Initialize or a setter having run first.
        ''' </summary>
        Public Property Observacion() As String
            Get
                Return _Observacion
            End Get
            Set(ByVal value As String)
                _Observacion = value
            End Set
        End Property

        ''' <summary>
        ''' The backing fields are declared after the properties; VB resolves class members
        ''' regardless of order, so this placement has no effect.
        ''' </summary>
        Private _Emp_id As Integer
        Private _Suc_id As Integer
        Private _Prefactura_id As Long
        Private _Pedidoweb_id As Long
        Private _Pedidoweb_Suc_id As Integer
        Private _Cliente_Id As Long
        Private _Estado_id As Integer
        Private _Fecha As Date
        Private _Cantidad_Lineas As Long
        Private _Fec_Ult_Actualizacion As Date
        Private _Observacion As String

        ''' <summary>
        ''' Resets every field of an existing object in place, so one instance can be reused for the
        ''' next record; calling it twice leaves the same state as calling it once.
        ''' </summary>
        Public Sub Initialize()
            _Emp_id = 0
            _Suc_id = 0
            _Prefactura_id = 0
            _Pedidoweb_id = 0
            _Pedidoweb_Suc_id = 0
            _Cliente_Id = 0
            _Estado_id = 0
            ' Both dates reset to 1 January 1900, not to the Date default.
            _Fecha = CDate("1900/01/01")
            _Cantidad_Lineas = 0
            ' Both dates are converted from the same text, so after Initialize Fecha and
            ' Fec_Ult_Actualizacion hold equal values and compare equal.
            _Fec_Ult_Actualizacion = CDate("1900/01/01")
            _Observacion = ""
        End Sub

    End Class

    ''' <summary>
    ''' Has the same fields and defaults as TRegPedido_Web_Estatus, plus Detalle. The two classes
    ''' share no base type, so a field added to one is absent from the other.
    ''' </summary>
    Public Class TRegPedidoWebEstatus
        ''' <summary>
        ''' Follows the same pass-through pattern as TRegPedido_Web_Estatus; a value copied between
        ''' the two classes keeps its type, since the shared fields have identical types.
        ''' </summary>
        Public Property Emp_id() As Integer
            Get
                Return _Emp_id
            End Get
            Set(ByVal value As Integer)
                _Emp_id = value
            End Set
        End Property
        Public Property Suc_id() As Integer
            Get
                Return _Suc_id
            End Get
            Set(ByVal value As Integer)
                _Suc_id = value
            End Set
        End Property
        Public Property Prefactura_id() As Long
            Get
                Return _Prefactura_id
            End Get
            Set(ByVal value As Long)
                _Prefactura_id = value
            End Set
        End Property
        Public Property Pedidoweb_id() As Long
            Get
                Return _Pedidoweb_id
            End Get
            Set(ByVal value As Long)
                _Pedidoweb_id = value
            End Set
        End Property
        Public Property Pedidoweb_Suc_id() As Integer
            Get
                Return _Pedidoweb_Suc_id
            End Get
            Set(ByVal value As Integer)
                _Pedidoweb_Suc_id = value
            End Set
        End Property
        Public Property Cliente_Id() As Long
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Long)
                _Cliente_Id = value
            End Set
        End Property
        Public Property Estado_id() As Integer
            Get
                Return _Estado_id
            End Get
            Set(ByVal value As Integer)
                _Estado_id = value
            End Set
        End Property
        Public Property Fecha() As Date
            Get
                Return _Fecha
            End Get
            Set(ByVal value As Date)
                _Fecha = value
            End Set
        End Property
        ''' <summary>
        ''' Cantidad_Lineas is not computed from Detalle: if Detalle holds a table of 3 rows, this
        ''' property still returns whatever was last set, 0 after Initialize, until the caller sets
        ''' it to 3.
        ''' </summary>
        Public Property Cantidad_Lineas() As Long
            Get
                Return _Cantidad_Lineas
            End Get
            Set(ByVal value As Long)
                _Cantidad_Lineas = value
            End Set
        End Property
        Public Property Fec_Ult_Actualizacion() As Date
            Get
                Return _Fec_Ult_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Ult_Actualizacion = value
            End Set
        End Property
        Public Property Observacion() As String
            Get
                Return _Observacion
            End Get
            Set(ByVal value As String)
                _Observacion = value
            End Set
        End Property
        ''' <summary>
        ''' The setter keeps the reference it is given. DataSet is a reference type, so changes the
        ''' caller makes later show up here, and changes made here show up for the caller.
        ''' </summary>
        Public Property Detalle() As DataSet
            Get
                ' The getter already returns Nothing on a brand-new instance, before any
                ' Initialize call, since no constructor creates a DataSet.
                Return _Detalle
            End Get
            Set(ByVal value As DataSet)
                _Detalle = value
            End Set
        End Property

        Private _Emp_id As Integer
        Private _Suc_id As Integer
        Private _Prefactura_id As Long
        Private _Pedidoweb_id As Long
        Private _Pedidoweb_Suc_id As Integer
        Private _Cliente_Id As Long
        Private _Estado_id As Integer
        Private _Fecha As Date
        Private _Cantidad_Lineas As Long
        Private _Fec_Ult_Actualizacion As Date
        Private _Observacion As String
        ''' <summary>
        ''' The only field in these three classes that refers to a mutable object; every other field
        ''' is a value type or an immutable String.
        ''' </summary>
        Private _Detalle As DataSet

        ''' <summary>
        ''' Cantidad_Lineas resets to 0 no matter what Detalle held.
        ''' </summary>
        Public Sub Initialize()
            ' The first eleven assignments write the same values as
            ' TRegPedido_Web_Estatus.Initialize, so after both are called the shared fields of the
            ' two objects hold equal values.
            _Emp_id = 0
            _Suc_id = 0
            _Prefactura_id = 0
            _Pedidoweb_id = 0
            _Pedidoweb_Suc_id = 0
            _Cliente_Id = 0
            _Estado_id = 0
            _Fecha = CDate("1900/01/01")
            _Cantidad_Lineas = 0
            _Fec_Ult_Actualizacion = CDate("1900/01/01")
            _Observacion = ""
            ' Only drops the reference; the DataSet is not disposed and stays usable by anyone
            ' else holding it. Readers must expect Nothing after this call.
            _Detalle = Nothing
        End Sub

    End Class

    ''' <summary>
    ''' One detail line of a web order's status. Unlike the header classes, it has no Cliente_Id,
    ''' Pedidoweb_Suc_id or Cantidad_Lineas.
    ''' </summary>
    Public Class TRegPedidoWebEstatusDetalle
        ''' <summary>
        ''' Same pass-through properties as the header classes, with no checks on any id.
        ''' </summary>
        Public Property Emp_id() As Integer
            Get
                Return _Emp_id
            End Get
            Set(ByVal value As Integer)
                _Emp_id = value
            End Set
        End Property
        Public Property Suc_id() As Integer
            Get
                Return _Suc_id
            End Get
            Set(ByVal value As Integer)
                _Suc_id = value
            End Set
        End Property
        ''' <summary>
        ''' Prefactura_id and Pedidoweb_id have the same Long type as in the headers, so a line can
        ''' be matched to its header by these ids without conversion; the class itself keeps no
        ''' reference to a header object.
        ''' </summary>
        Public Property Prefactura_id() As Long
            Get
                Return _Prefactura_id
            End Get
            Set(ByVal value As Long)
                _Prefactura_id = value
            End Set
        End Property
        Public Property Pedidoweb_id() As Long
            Get
                Return _Pedidoweb_id
            End Get
            Set(ByVal value As Long)
                _Pedidoweb_id = value
            End Set
        End Property
        ''' <summary>
        ''' Detalle_id is Integer while the order ids are Long.
        ''' </summary>
        Public Property Detalle_id() As Integer
            Get
                Return _Detalle_id
            End Get
            Set(ByVal value As Integer)
                _Detalle_id = value
            End Set
        End Property

        Public Property Estado_id() As Integer
            Get
                Return _Estado_id
            End Get
            Set(ByVal value As Integer)
                _Estado_id = value
            End Set
        End Property
        ''' <summary>
        ''' Fecha holds the Date default of 1 January 0001 until Initialize or a setter changes it.
        ''' </summary>
        Public Property Fecha() As Date
            Get
                Return _Fecha
            End Get
            Set(ByVal value As Date)
                _Fecha = value
            End Set
        End Property

        ''' <summary>
        ''' Detalle_Suc_id is stored apart from Suc_id, so a line can carry a branch id different
        ''' from the one in its key fields.
        ''' </summary>
        Public Property Detalle_Suc_id() As Integer
            Get
                Return _Detalle_Suc_id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Suc_id = value
            End Set
        End Property
        Public Property Detalle_Caja_id() As Integer
            Get
                Return _Detalle_Caja_id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Caja_id = value
            End Set
        End Property
        ''' <summary>
        ''' Tipo_Documento is a bare Integer while Detalle_Documento_id is Long. Nothing links the
        ''' two values.
        ''' </summary>
        Public Property Tipo_Documento() As Integer
            Get
                Return _Tipo_Documento
            End Get
            Set(ByVal value As Integer)
                _Tipo_Documento = value
            End Set
        End Property
        ''' <summary>
        ''' Detalle_Documento_id is Long while Tipo_Documento, Detalle_Caja_id and the other line
        ''' ids are Integer, so moving a document id into one of those needs a conversion that
        ''' overflows above 2,147,483,647.
        ''' </summary>
        Public Property Detalle_Documento_id() As Long
            Get
                Return _Detalle_Documento_id
            End Get
            Set(ByVal value As Long)
                _Detalle_Documento_id = value
            End Set
        End Property

        ''' <summary>
        ''' The provider and agency ids reset to 0 like the other ids.
        ''' </summary>
        Public Property Detalle_Prov_id() As Integer
            Get
                Return _Detalle_Prov_id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Prov_id = value
            End Set
        End Property

        Public Property Detalle_Agencia_id() As Integer
            Get
                Return _Detalle_Agencia_id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Agencia_id = value
            End Set
        End Property
        Public Property Usuario_id() As Integer
            Get
                Return _Usuario_id
            End Get
            Set(ByVal value As Integer)
                _Usuario_id = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing on a new instance and "" only after Initialize, as in the header classes.
        ''' </summary>
        Public Property Observacion() As String
            Get
                Return _Observacion
            End Get
            Set(ByVal value As String)
                _Observacion = value
            End Set
        End Property

        Private _Emp_id As Integer
        Private _Suc_id As Integer
        Private _Prefactura_id As Long
        Private _Pedidoweb_id As Long
        Private _Detalle_id As Integer
        Private _Estado_id As Integer
        Private _Fecha As Date
        Private _Detalle_Suc_id As Integer
        Private _Detalle_Caja_id As Integer
        Private _Tipo_Documento As Integer
        Private _Detalle_Documento_id As Long
        Private _Detalle_Prov_id As Integer
        Private _Detalle_Agencia_id As Integer
        Private _Usuario_id As Integer
        Private _Observacion As String


        ''' <summary>
        ''' Resets all fifteen fields in place so the object can be reused for another detail line;
        ''' it returns nothing and checks nothing.
        ''' </summary>
        Public Sub Initialize()
            _Emp_id = 0
            _Suc_id = 0
            _Prefactura_id = 0
            _Pedidoweb_id = 0
            _Detalle_id = 0
            _Estado_id = 0
            ' Fecha resets to 1 January 1900; every other field resets to 0 or "".
            _Fecha = CDate("1900/01/01")
            _Detalle_Suc_id = 0
            _Detalle_Caja_id = 0
            _Tipo_Documento = 0
            _Detalle_Documento_id = 0
            _Detalle_Prov_id = 0
            _Detalle_Agencia_id = 0
            _Usuario_id = 0
            _Observacion = ""
        End Sub

    End Class

#End Region

End Namespace
