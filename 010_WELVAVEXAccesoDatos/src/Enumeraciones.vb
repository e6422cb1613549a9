''' <summary>
''' Declares plain numbered option sets: date formats, arithmetic operators, filter comparison
''' operators, date parts, column and field types, join kinds, parameter directions, database
''' engines and sort order.
''' </summary>
Public Enum FormatoFechas
    YYYYMMddHHmmss = 0
    YYYYMMdd = 1
    ddMMYYYY = 2
    MMddYYYY = 3
    HHmmss = 4
End Enum

Public Enum OperacionExp
    Suma = 0
    Resta = 1
    Mult = 2
    Div = 3
    BitAnd = 4
    [Mod] = 5
End Enum

Public Enum OperadoresFiltros
    Igual = 0
    Diferente = 1
    Mayor = 2
    Menor = 3
    MayorOIgual = 4
    MenorOIgual = 5
    Parecido = 6
    En = 7
    No_En = 8
    Es_Nulo = 9
    No_Es_Nulo = 10
End Enum

Public Enum PartOfDate
    YYYY = 0
    YY = 1
    MM = 2
    DD = 3
    HH = 4
    MI = 5
    SS = 6
    WW = 7
    DY = 8
    DW = 9
End Enum

''' <summary>
''' Varchar is 0 here but 4 in TypeField, and the other shared names differ too, so convert between
''' the two by name, never by number.
''' </summary>
Public Enum TTTypeColumn
    Varchar = 0
    Int = 1
    Smallint = 2
    Money = 3
    Float = 4
    Bit = 5
    datetime = 6
End Enum

Public Enum TTipoJoin
    Left = 0
    Right = 1
    Inner = 2
    Full = 3
End Enum

Public Enum TTipoParamSP
    Input = 0
    Output = 1
End Enum

Public Enum TipoBaseDatos
    MSSQL = 0
    ORACLE = 1
End Enum

Public Enum TipoOrden
    Ninguno = 0
    Ascendente = 1
    Descendente = 2
End Enum

Public Enum TypeField
    Money = 0
    Float = 1
    Int = 2
    Smallint = 3
    Varchar = 4
    Bit = 5
End Enum

''' <summary>
''' The one file that uses it passes these where an OperadoresFiltros is expected.
''' </summary>
Public Enum TCompara
    ''' <summary>
    ''' Empieza_con takes Parecido's value 6, so a cast to OperadoresFiltros lands on Parecido.
    ''' </summary>
    Igual = OperadoresFiltros.Igual
    Empieza_con = OperadoresFiltros.Parecido
End Enum

''' <summary>
''' Part 016 passes this where an OperadoresFiltros is expected.
''' </summary>
Public Enum Comparacion
    Igual = OperadoresFiltros.Igual
End Enum
