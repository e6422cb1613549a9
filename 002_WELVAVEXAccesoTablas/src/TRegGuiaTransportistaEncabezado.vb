' Holds the header of a carrier guide: truck, driver, departure and return dates, a note and a
' text status. It keeps a date and user for each of six lifecycle steps: create, modify, apply,
' print, un-apply and settle. The constructor runs Initialize, so every new instance starts from
' fixed defaults. Initialize in turn calls Genera_Tabla_Detalle, which gives Detalle a fresh,
' empty table with a fixed seven-column schema. Callers can therefore add rows straight away and
' need not build the table first.
Namespace WELVAVEX.AccesoTablas
#Region "Credenciales de la Guía Detalle "

    Public Class TRegGuiaTransportistaEncabezado
#Region "Variables"
        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        ''' <summary>
        ''' Long in the header, while the Guia_Id column built by Genera_Tabla_Detalle is Int32. Row
        ''' values copied from this property must fit in Int32.
        ''' </summary>
        Private _Guia_Id As Long
        Private _Camion_Id As Integer
        Private _Chofer_Id As Integer
        Private _Fecha_Salida As Date
        Private _Fecha_Ingreso As Date
        Private _Observacion As String
        Private _Estado As String
        ''' <summary>
        ''' Audit pairs follow a date-then-user pattern. After Initialize, an unrecorded stage reads
        ''' as 1900-01-01 with user 0.
        ''' </summary>
        Private _Fecha_Crea As Date
        Private _Usuario_Crea As Integer
        Private _Fecha_Modifica As Date
        Private _Usuario_Modifica As Integer
        Private _Fecha_Aplica As Date
        Private _Usuario_Aplica As Integer
        Private _Fecha_Imprime As Date
        Private _Usuario_Imprime As Integer
        ''' <summary>
        ''' Kept separate from the Aplica pair, so undoing an application does not overwrite the
        ''' date and user of the original application.
        ''' </summary>
        Private _Fecha_DesAplica As Date
        Private _Usuario_DesAplica As Integer
        Private _Fecha_Liquida As Date
        Private _Usuario_Liquida As Integer
        ''' <summary>
        ''' Never Nothing on a newly constructed instance, because the constructor path always
        ''' builds a table for it.
        ''' </summary>
        Private _Detalle As Data.DataTable
#End Region

#Region "Propiedades"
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
        Public Property Guia_Id() As Long
            Get
                Return _Guia_Id
            End Get
            Set(ByVal value As Long)
                _Guia_Id = value
            End Set
        End Property
        Public Property Camion_Id() As Integer
            Get
                Return _Camion_Id
            End Get
            Set(ByVal value As Integer)
                _Camion_Id = value
            End Set
        End Property
        Public Property Chofer_Id() As Integer
            Get
                Return _Chofer_Id
            End Get
            Set(ByVal value As Integer)
                _Chofer_Id = value
            End Set
        End Property
        Public Property Fecha_Salida() As Date
            Get
                Return _Fecha_Salida
            End Get
            Set(ByVal value As Date)
                _Fecha_Salida = value
            End Set
        End Property
        Public Property Fecha_Ingreso() As Date
            Get
                Return _Fecha_Ingreso
            End Get
            Set(ByVal value As Date)
                _Fecha_Ingreso = value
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
        Public Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property
        Public Property Fecha_Crea() As Date
            Get
                Return _Fecha_Crea
            End Get
            Set(ByVal value As Date)
                _Fecha_Crea = value
            End Set
        End Property
        Public Property Usuario_Crea() As Integer
            Get
                Return _Usuario_Crea
            End Get
            Set(ByVal value As Integer)
                _Usuario_Crea = value
            End Set
        End Property
        Public Property Fecha_Modifica() As Date
            Get
                Return _Fecha_Modifica
            End Get
            Set(ByVal value As Date)
                _Fecha_Modifica = value
            End Set
        End Property
        Public Property Usuario_Modifica() As Integer
            Get
                Return _Usuario_Modifica
            End Get
            Set(ByVal value As Integer)
                _Usuario_Modifica = value
            End Set
        End Property
        Public Property Fecha_Aplica() As Date
            Get
                Return _Fecha_Aplica
            End Get
            Set(ByVal value As Date)
                _Fecha_Aplica = value
            End Set
        End Property
        Public Property Usuario_Aplica() As Integer
            Get
                Return _Usuario_Aplica
            End Get
            Set(ByVal value As Integer)
                _Usuario_Aplica = value
            End Set
        End Property
        Public Property Fecha_Imprime() As Date
            Get
                Return _Fecha_Imprime
            End Get
            Set(ByVal value As Date)
                _Fecha_Imprime = value
            End Set
        End Property
        Public Property Usuario_Imprime() As Integer
            Get
                Return _Usuario_Imprime
            End Get
            Set(ByVal value As Integer)
                _Usuario_Imprime = value
            End Set
        End Property
        Public Property Fecha_DesAplica() As Date
            Get
                Return _Fecha_DesAplica
            End Get
            Set(ByVal value As Date)
                _Fecha_DesAplica = value
            End Set
        End Property
        Public Property Usuario_DesAplica() As Integer
            Get
                Return _Usuario_DesAplica
            End Get
            Set(ByVal value As Integer)
                _Usuario_DesAplica = value
            End Set
        End Property
        Public Property Fecha_Liquida() As Date
            Get
                Return _Fecha_Liquida
            End Get
            Set(ByVal value As Date)
                _Fecha_Liquida = value
            End Set
        End Property
        Public Property Usuario_Liquida() As Integer
            Get
                Return _Usuario_Liquida
            End Get
            Set(ByVal value As Integer)
                _Usuario_Liquida = value
            End Set
        End Property
        Public Property Detalle() As Data.DataTable
            Get
                Return _Detalle
            End Get
            Set(ByVal value As Data.DataTable)
                _Detalle = value
            End Set
        End Property
#End Region

#Region "Procedimientos"
        ''' <summary>
        ''' Running Initialize here differs from the other record classes. A new instance already
        ''' has 1900 dates, empty strings and a schema-bearing detail table.
        ''' </summary>
        Public Sub New()
            Call Me.Initialize()
        End Sub

        ''' <summary>
        ''' Calling Initialize again on a used instance replaces Detalle with a new empty table.
        ''' Rows already held are no longer reachable through this object. Anyone holding the old
        ''' table keeps it unchanged.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            Me._Guia_Id = 0
            Me._Camion_Id = 0
            Me._Chofer_Id = 0
            Me._Fecha_Salida = CDate("1900/01/01")
            Me._Fecha_Ingreso = CDate("1900/01/01")
            Me._Observacion = ""
            Me._Estado = ""
            Me._Fecha_Crea = CDate("1900/01/01")
            Me._Usuario_Crea = 0
            Me._Fecha_Modifica = CDate("1900/01/01")
            Me._Usuario_Modifica = 0
            Me._Fecha_Aplica = CDate("1900/01/01")
            Me._Usuario_Aplica = 0
            Me._Fecha_Imprime = CDate("1900/01/01")
            Me._Usuario_Imprime = 0
            Me._Fecha_DesAplica = CDate("1900/01/01")
            Me._Usuario_DesAplica = 0
            Me._Fecha_Liquida = CDate("1900/01/01")
            Me._Usuario_Liquida = 0
            ' The table is built by the public factory, so it always matches the schema
            ' Genera_Tabla_Detalle defines, whether the call comes from New or from a later reset.
            Me._Detalle = Me.Genera_Tabla_Detalle
        End Sub

        ''' <summary>
        ''' Each call returns a distinct, empty DataTable. Callers who need a matching detail table,
        ''' for example to fill and assign back through Detalle, get the same schema without sharing
        ''' rows.
        ''' </summary>
        Public Function Genera_Tabla_Detalle() As DataTable

            ' The column collection is taken from the new table itself, so every Add below
            ' attaches a column directly to objTable.
            Dim objTable As New DataTable
            Dim objColumna As DataColumnCollection = objTable.Columns

            objColumna.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
            objColumna.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            ' Typed Int32 here, whereas the class property Guia_Id is Long.
            objColumna.Add(New DataColumn("Guia_Id", Type.GetType("System.Int32")))
            objColumna.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
            objColumna.Add(New DataColumn("Guia_Cliente", Type.GetType("System.Int32")))
            ' The two bundle columns are Double, so fractional quantities are allowed.
            objColumna.Add(New DataColumn("Bulto_General", Type.GetType("System.Double")))
            objColumna.Add(New DataColumn("Bulto_Fragil", Type.GetType("System.Double")))

            ' Returned with no rows and no primary key, so duplicate Detalle_Id values are not
            ' rejected by the table.
            Return objTable
        End Function
#End Region
    End Class
#End Region

End Namespace
