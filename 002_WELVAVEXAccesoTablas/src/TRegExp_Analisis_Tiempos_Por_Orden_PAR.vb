' Holds one row of per-order timing analysis in memory. The row has company, cost-center, branch
' and order identifiers, text status fields, Date values for stage timestamps and durations, and
' five TimeSpan values beside some of those Dates. The private fields carry the data and the
' public properties are the only way in or out. The setters for the table columns write a field
' only when the new value differs from the stored one, while the TimeSpan setters always write.
' Nothing is set at construction, so Initialize must run before a row is filled if the fields are
' to hold the non-null defaults the table comment lists.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' There is no constructor, so until Initialize runs a new instance keeps .NET defaults: 0 for
    ''' numbers, Nothing for strings, Date.MinValue for dates and TimeSpan.Zero for spans.
    ''' </summary>
    Public Class TRegExp_Analisis_Tiempos_Por_Orden_PAR
        '-------------------------INICIO TABLA-------------------------
        '[Emp_Id] SMALLINT NOT NULL,
        '[CC_id] SMALLINT NOT NULL,
        '[Suc_Id] SMALLINT NOT NULL,
        '[Orden_Id] INT NOT NULL,
        '[Estatus] VARCHAR(20) NOT NULL DEFAULT '',
        '[Orden_Lista] SMALLINT NOT NULL DEFAULT 0,
        '[Suc_Nombre] VARCHAR(100) NOT NULL DEFAULT '',
        '[Entro] DATETIME NOT NULL,
        '[Salio] DATETIME NOT NULL,
        '[Duro] DATETIME NOT NULL,
        '[Orden] DATETIME NOT NULL,
        '[Despacho] DATETIME NOT NULL,
        '[Factura] DATETIME NOT NULL,
        '[Ruta] DATETIME NOT NULL,
        '[Terminada] DATETIME NOT NULL,
        '[Duro_Orden] DATETIME NOT NULL,
        '[Duro_Despacho] DATETIME NOT NULL,
        '[Duro_Factura] DATETIME NOT NULL,
        '[Duro_Ruta] DATETIME NOT NULL,
        '[Estimado] DATETIME NOT NULL,
        '[Estimado_Cambio] DATETIME NOT NULL,
        '[Diferencia] DATETIME NOT NULL,
        '[Retraso] VARCHAR(20) NOT NULL DEFAULT '',
        '[Estado] VARCHAR(20) NOT NULL DEFAULT '' 
        '-------------------------FIN TABLA-------------------------   
        Dim _Emp_Id As Short
        ''' <summary>
        ''' The identifier fields and Orden_Lista use Short to match their SMALLINT columns, so
        ''' values must fit between -32768 and 32767; only Orden_Id is Integer, for its INT column.
        ''' </summary>
        Dim _CC_id As Short
        Dim _Suc_Id As Short
        Dim _Orden_Id As Integer
        ''' <summary>
        ''' Text fields stay Nothing until Initialize makes them "". Nothing in this class limits
        ''' them to the VARCHAR sizes in the table comment, so a 25-character Estatus is held as
        ''' given.
        ''' </summary>
        Dim _Estatus As String
        Dim _Orden_Lista As Short
        Dim _Suc_Nombre As String
        Dim _Entro As Date
        Dim _Salio As Date
        ''' <summary>
        ''' Duro and the Duro_* fields are durations held as Date because their columns are
        ''' DATETIME. No code in this class converts between a Date field and its TimeSpan
        ''' counterpart, so the two agree only if whoever sets them keeps them in step.
        ''' </summary>
        Dim _Duro As Date
        Dim _Orden As Date
        Dim _Despacho As Date
        Dim _Factura As Date
        Dim _Ruta As Date
        Dim _Terminada As Date
        Dim _Duro_Orden As Date
        Dim _Duro_Despacho As Date
        Dim _Duro_Factura As Date
        Dim _Duro_Ruta As Date
        Dim _Estimado As Date
        Dim _Estimado_Cambio As Date
        Dim _Diferencia As Date
        Dim _Retraso As String
        Dim _Estado As String

        ''' <summary>
        ''' EstimadoTS and DiferenciaTS are separate storage next to Estimado and Diferencia and
        ''' have no column in the table comment.
        ''' </summary>
        Dim _EstimadoTS As TimeSpan
        Dim _DiferenciaTS As TimeSpan

        ''' <summary>
        ''' DuroTS, EntroTS and SalioTS likewise sit beside Duro, Entro and Salio without being
        ''' derived from them here.
        ''' </summary>
        Dim _DuroTS As TimeSpan
        Dim _EntroTS As TimeSpan
        Dim _SalioTS As TimeSpan

        Public Property Emp_Id As Short
            Get
                Return Me._Emp_Id
            End Get
            Set(ByVal value As Short)
                ' The setter compares before assigning, and because it does nothing else the end
                ' state equals a plain assignment. With Emp_Id at 3, setting 3 leaves 3 and
                ' setting 4 stores 4. Every column setter in this class follows the same pattern.
                If (Me._Emp_Id <> value) Then
                    Me._Emp_Id = value
                End If
            End Set
        End Property

        Public Property CC_id As Short
            Get
                Return Me._CC_id
            End Get
            Set(ByVal value As Short)
                If (Me._CC_id <> value) Then
                    Me._CC_id = value
                End If
            End Set
        End Property

        Public Property Suc_Id As Short
            Get
                Return Me._Suc_Id
            End Get
            Set(ByVal value As Short)
                If (Me._Suc_Id <> value) Then
                    Me._Suc_Id = value
                End If
            End Set
        End Property

        Public Property Orden_Id As Integer
            Get
                Return Me._Orden_Id
            End Get
            Set(ByVal value As Integer)
                If (Me._Orden_Id <> value) Then
                    Me._Orden_Id = value
                End If
            End Set
        End Property

        Public Property Estatus As String
            Get
                Return Me._Estatus
            End Get
            Set(ByVal value As String)
                ' The shared String.Equals compares ordinally and case-sensitively and accepts
                ' Nothing on either side. Nothing against Nothing is equal and skipped, while
                ' Nothing against "" is different and stores "". "abc" against "ABC" also counts
                ' as different and stores the new text.
                If (String.Equals(Me._Estatus, value) = False) Then
                    Me._Estatus = value
                End If
            End Set
        End Property

        Public Property Orden_Lista As Short
            Get
                Return Me._Orden_Lista
            End Get
            Set(ByVal value As Short)
                If (Me._Orden_Lista <> value) Then
                    Me._Orden_Lista = value
                End If
            End Set
        End Property


        Public Property Suc_Nombre As String
            Get
                Return Me._Suc_Nombre
            End Get
            Set(ByVal value As String)
                If (String.Equals(Me._Suc_Nombre, value) = False) Then
                    Me._Suc_Nombre = value
                End If
            End Set
        End Property

        Public Property Entro As Date
            Get
                Return Me._Entro
            End Get
            Set(ByVal value As Date)
                ' Date inequality compares the full value, including the time of day, so
                ' 1900/01/01 00:00 and 1900/01/01 00:01 differ and the new value is stored.
                If (Me._Entro <> value) Then
                    Me._Entro = value
                End If
            End Set
        End Property

        Public Property Salio As Date
            Get
                Return Me._Salio
            End Get
            Set(ByVal value As Date)
                If (Me._Salio <> value) Then
                    Me._Salio = value
                End If
            End Set
        End Property

        Public Property Duro As Date
            Get
                Return Me._Duro
            End Get
            Set(ByVal value As Date)
                If (Me._Duro <> value) Then
                    Me._Duro = value
                End If
            End Set
        End Property

        Public Property Orden As Date
            Get
                Return Me._Orden
            End Get
            Set(ByVal value As Date)
                If (Me._Orden <> value) Then
                    Me._Orden = value
                End If
            End Set
        End Property

        Public Property Despacho As Date
            Get
                Return Me._Despacho
            End Get
            Set(ByVal value As Date)
                If (Me._Despacho <> value) Then
                    Me._Despacho = value
                End If
            End Set
        End Property

        Public Property Factura As Date
            Get
                Return Me._Factura
            End Get
            Set(ByVal value As Date)
                If (Me._Factura <> value) Then
                    Me._Factura = value
                End If
            End Set
        End Property

        Public Property Ruta As Date
            Get
                Return Me._Ruta
            End Get
            Set(ByVal value As Date)
                If (Me._Ruta <> value) Then
                    Me._Ruta = value
                End If
            End Set
        End Property


        Public Property Terminada As Date
            Get
                Return Me._Terminada
            End Get
            Set(ByVal value As Date)
                If (Me._Terminada <> value) Then
                    Me._Terminada = value
                End If
            End Set
        End Property

        Public Property Duro_Orden As Date
            Get
                Return Me._Duro_Orden
            End Get
            Set(ByVal value As Date)
                If (Me._Duro_Orden <> value) Then
                    Me._Duro_Orden = value
                End If
            End Set
        End Property

        Public Property Duro_Despacho As Date
            Get
                Return Me._Duro_Despacho
            End Get
            Set(ByVal value As Date)
                If (Me._Duro_Despacho <> value) Then
                    Me._Duro_Despacho = value
                End If
            End Set
        End Property


        Public Property Duro_Factura As Date
            Get
                Return Me._Duro_Factura
            End Get
            Set(ByVal value As Date)
                If (Me._Duro_Factura <> value) Then
                    Me._Duro_Factura = value
                End If
            End Set
        End Property

        Public Property Duro_Ruta As Date
            Get
                Return Me._Duro_Ruta
            End Get
            Set(ByVal value As Date)
                If (Me._Duro_Ruta <> value) Then
                    Me._Duro_Ruta = value
                End If
            End Set
        End Property

        Public Property Estimado As Date
            Get
                Return Me._Estimado
            End Get
            Set(ByVal value As Date)
                If (Me._Estimado <> value) Then
                    Me._Estimado = value
                End If
            End Set
        End Property

        Public Property Estimado_Cambio As Date
            Get
                Return Me._Estimado_Cambio
            End Get
            Set(ByVal value As Date)
                If (Me._Estimado_Cambio <> value) Then
                    Me._Estimado_Cambio = value
                End If
            End Set
        End Property

        Public Property Diferencia As Date
            Get
                Return Me._Diferencia
            End Get
            Set(ByVal value As Date)
                If (Me._Diferencia <> value) Then
                    Me._Diferencia = value
                End If
            End Set
        End Property


        Public Property Retraso As String
            Get
                Return Me._Retraso
            End Get
            Set(ByVal value As String)
                If (String.Equals(Me._Retraso, value) = False) Then
                    Me._Retraso = value
                End If
            End Set
        End Property

        Public Property Estado As String
            Get
                Return Me._Estado
            End Get
            Set(ByVal value As String)
                If (String.Equals(Me._Estado, value) = False) Then
                    Me._Estado = value
                End If
            End Set
        End Property


        Public Property EstimadoTS As TimeSpan
            Get
                Return Me._EstimadoTS
            End Get
            Set(ByVal value As TimeSpan)
                ' Unlike the column setters, the TimeSpan setters assign without comparing first.
                Me._EstimadoTS = value
            End Set
        End Property
        Public Property DiferenciaTS As TimeSpan
            Get
                Return Me._DiferenciaTS
            End Get
            Set(ByVal value As TimeSpan)
                Me._DiferenciaTS = value
            End Set
        End Property


        Public Property DuroTS As TimeSpan
            Get
                Return Me._DuroTS
            End Get
            Set(ByVal value As TimeSpan)
                Me._DuroTS = value
            End Set
        End Property
        Public Property EntroTS As TimeSpan
            Get
                Return Me._EntroTS
            End Get
            Set(ByVal value As TimeSpan)
                Me._EntroTS = value
            End Set
        End Property
        Public Property SalioTS As TimeSpan
            Get
                Return Me._SalioTS
            End Get
            Set(ByVal value As TimeSpan)
                Me._SalioTS = value
            End Set
        End Property


        ''' <summary>
        ''' Resets every field to the table's non-null defaults: numbers to 0, text to "", each Date
        ''' to 1900/01/01 and each TimeSpan to zero. It writes the fields directly, so the setter
        ''' comparisons are bypassed. Calling it on a used instance clears the previous row, which
        ''' lets one instance be reused.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._CC_id = 0
            Me._Suc_Id = 0
            Me._Orden_Id = 0
            Me._Estatus = ""
            Me._Orden_Lista = 0
            Me._Suc_Nombre = ""
            ' CDate parses the year-first string on each call. The same 1900/01/01 placeholder
            ' goes into all fifteen Date fields, so the NOT NULL DATETIME columns always have a
            ' value.
            Me._Entro = CDate("1900/01/01")
            Me._Salio = CDate("1900/01/01")
            Me._Duro = CDate("1900/01/01")
            Me._Orden = CDate("1900/01/01")
            Me._Despacho = CDate("1900/01/01")
            Me._Factura = CDate("1900/01/01")
            Me._Ruta = CDate("1900/01/01")
            Me._Terminada = CDate("1900/01/01")
            Me._Duro_Orden = CDate("1900/01/01")
            Me._Duro_Despacho = CDate("1900/01/01")
            Me._Duro_Factura = CDate("1900/01/01")
            Me._Duro_Ruta = CDate("1900/01/01")
            Me._Estimado = CDate("1900/01/01")
            Me._Estimado_Cambio = CDate("1900/01/01")
            Me._Diferencia = CDate("1900/01/01")
            Me._Retraso = ""
            Me._Estado = ""

            ' The TimeSpan fields are cleared too, even though they have no column, so a reused
            ' instance carries no stale durations from the previous row.
            Me._EstimadoTS = TimeSpan.Zero
            Me._DiferenciaTS = TimeSpan.Zero
            Me._DuroTS = TimeSpan.Zero
            Me._EntroTS = TimeSpan.Zero
            Me._SalioTS = TimeSpan.Zero

        End Sub
    End Class
End Namespace
