Namespace WELVAVEX.AccesoTablas
    Public Class TRegListaOf
        ''' <summary>
        ''' Arreglo de pedidos
        ''' </summary>
        ''' <remarks>
        ''' Este atributo es el que contiene el objeto generado para agrega a la clase TRegPedidoSalida desde el programa
        ''' </remarks>
        Public Lista As List(Of TRegDespacho) 'Arreglo de tipo objeto


        ''' <summary>
        ''' Retorna el mensaje de error en caso que el proceso de llenado de lista de pedidos falle
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena en caso un error de lectura en la base de datos, pregunta por la longitud.
        ''' </remarks>
        Public msgError As String
        ''' <summary>
        ''' Almacena el tipo de lista devuelta
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena si la lista es por Vencer, Vencidos o Pendientes
        ''' </remarks>
        Public Tipo As String

        ''' <summary>
        ''' Constructor de la clase TRegListaOf
        ''' </summary>
        ''' <remarks>
        ''' Inicializa las variables de la clase TRegListaOf
        ''' </remarks>
        Public Sub New()
            ' Lista starts as Nothing, not an empty list, so reading Lista.Count before it is
            ' filled throws a NullReferenceException.
            Me.Lista = Nothing
            Me.msgError = ""
            ' Tipo stays an empty string until the list is filled, so an empty Tipo does not name
            ' any of the list kinds.
            Me.Tipo = ""
        End Sub

    End Class

    ''' <summary>
    ''' Same shape as TRegListaOf, but its Lista holds TRegCola_Picking_Impresor items.
    ''' </summary>
    Public Class TRegListaPickingOf
        ''' <summary>
        ''' Arreglo de pedidos
        ''' </summary>
        ''' <remarks>
        ''' Este atributo es el que contiene el objeto generado para agrega a la clase TRegPedidoSalida desde el programa
        ''' </remarks>
        Public Lista As List(Of TRegCola_Picking_Impresor) 'Arreglo de tipo objeto

        ''' <summary>
        ''' Retorna el mensaje de error en caso que el proceso de llenado de lista de pedidos falle
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena en caso un error de lectura en la base de datos, pregunta por la longitud.
        ''' </remarks>
        Public msgError As String
        ''' <summary>
        ''' Almacena el tipo de lista devuelta
        ''' </summary>
        ''' <remarks>
        ''' Este atributo almacena si la lista es por Recibidos NO Picking, En PICKING o PICKING Terminado
        ''' </remarks>
        Public Tipo As String

        ''' <summary>
        ''' Constructor de la clase TRegListaPickingOf
        ''' </summary>
        ''' <remarks>
        ''' Inicializa las variables de la clase TRegListaPickingOf
        ''' </remarks>
        Public Sub New()
            ' Lista starts as Nothing here too; check it before reading Count or looping over it.
            Me.Lista = Nothing
            Me.msgError = ""
            ' Tipo stays an empty string until filled, so an empty value does not name any picking
            ' list kind.
            Me.Tipo = ""
        End Sub

    End Class
End Namespace
