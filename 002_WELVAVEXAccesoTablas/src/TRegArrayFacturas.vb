Namespace WELVAVEX.AccesoTablas

    Public Class TRegArrayFacturas
        ''' <summary>
        ''' Arreglo de objetos TRegFactura
        ''' </summary>
        ''' <remarks>
        ''' Este atributo es la clase que contiene el objeto de las facturas por pedido.
        ''' </remarks>
        Public Lista As TRegFactura()
        ''' <summary>
        ''' Retorna el mensaje de error en caso que el proceso de llenado de facturas falle
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena en caso un error de lectura en la base de datos, pregunta por la longitud.
        ''' </remarks>
        Public msgError As String
        ''' <summary>
        ''' Almacena el gran total del pedido
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena el gran total del pedido, esto para controlarlo desde el programa para crear la OF
        ''' </remarks>
        Public GranTotal As Double
        ''' <summary>
        ''' Inicializa las variables de la clase TRegArrayFacturas
        ''' </summary>
        ''' <remarks>
        ''' Constructor de la clase TRegArrayFacturas
        ''' </remarks>
        Public Sub New()
            ' Lista starts as Nothing, not an empty array, so reading Lista.Length before it is
            ' filled throws a NullReferenceException.
            Me.Lista = Nothing
            Me.msgError = ""
            ' Being a Double, a total built by adding many amounts can differ from the exact
            ' decimal sum in the last digits.
            Me.GranTotal = 0
        End Sub
    End Class

End Namespace
