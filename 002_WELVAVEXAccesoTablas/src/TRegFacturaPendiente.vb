' Holds one pending invoice entry as plain properties: company, branch, pending number and date,
' document type, cash register, invoice, movement, client and billing warehouse, plus a flag for
' an annulment and a DataSet of detail rows. The code only stores and returns values. Initialize
' must be called explicitly to reach its defaults, where the date is 1 January 1900 and the
' DataSet is Nothing.
Namespace WELVAVEX.AccesoTablas

    Public Class TRegFacturaPendiente
        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        Private _Pendiente_Id As Integer
        Private _Pendiente_Fecha As Date
        Private _TipoDoc_id As Integer
        Private _Caja_Id As Integer
        Private _Factura_Id As Integer
        Private _Mov_Id As Integer
        Private _Detalle As Data.DataSet
        Private _EsAnulacion As Boolean
        Private _BodegaFacturacion_Id As Integer
        Private _Cliente_Id As Integer


        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(ByVal value As Integer)
                _Suc_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Exposed as Pendiente but backed by _Pendiente_Id. Any name-based mapping to columns must
        ''' use this property name.
        ''' </summary>
        Public Property Pendiente() As Integer
            Get
                Return _Pendiente_Id
            End Get
            Set(ByVal value As Integer)
                _Pendiente_Id = value
            End Set
        End Property
        Public Property Pendiente_Fecha() As Date
            Get
                Return _Pendiente_Fecha
            End Get
            Set(ByVal value As Date)
                _Pendiente_Fecha = value
            End Set
        End Property
        Public Property TipoDoc_id() As Integer
            Get
                Return _TipoDoc_id
            End Get
            Set(ByVal value As Integer)
                _TipoDoc_id = value
            End Set
        End Property
        Public Property Caja_Id() As Integer
            Get
                Return _Caja_Id
            End Get
            Set(ByVal value As Integer)
                _Caja_Id = value
            End Set
        End Property
        Public Property Factura_Id() As Integer
            Get
                Return _Factura_Id
            End Get
            Set(ByVal value As Integer)
                _Factura_Id = value
            End Set
        End Property
        Public Property Mov_Id() As Integer
            Get
                Return _Mov_Id
            End Get
            Set(ByVal value As Integer)
                _Mov_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Stores the caller's DataSet reference rather than a copy. Changes the caller makes to it
        ''' afterwards show up here.
        ''' </summary>
        Public Property Detalle() As Data.DataSet
            Get
                Return _Detalle
            End Get
            Set(ByVal value As Data.DataSet)
                _Detalle = value
            End Set
        End Property
        ''' <summary>
        ''' Plain flag with no effect inside the class. Its meaning rests entirely on the code that
        ''' reads it.
        ''' </summary>
        Public Property EsAnulacion As Boolean
            Get
                Return _EsAnulacion
            End Get
            Set(ByVal value As Boolean)
                _EsAnulacion = value
            End Set
        End Property
        Public Property BodegaFacturacion_Id As Integer
            Get
                Return _BodegaFacturacion_Id
            End Get
            Set(ByVal value As Integer)
                _BodegaFacturacion_Id = value
            End Set
        End Property
        Public Property Cliente_Id As Integer
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Integer)
                _Cliente_Id = value
            End Set
        End Property

        ''' <summary>
        ''' Resets every field, and in turn leaves Detalle as Nothing. Consumers must assign a
        ''' DataSet before touching its tables.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            Me._Pendiente_Id = 0
            ' Parsed by CDate under the current culture to 1 January 1900. That is the value an
            ' unset date compares equal to after this call.
            Me._Pendiente_Fecha = CDate("1900/01/01")
            Me._TipoDoc_id = 0
            Me._Caja_Id = 0
            Me._Factura_Id = 0
            Me._Mov_Id = 0
            Me._Detalle = Nothing
            Me._EsAnulacion = False
            Me._Cliente_Id = 0
            Me._BodegaFacturacion_Id = 0
        End Sub

    End Class
End Namespace
