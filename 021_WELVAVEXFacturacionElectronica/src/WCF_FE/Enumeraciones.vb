' Declares the three enumerations exchanged with the electronic invoicing service: currency,
' voucher situation and document type. Each is a data contract whose Name and Namespace must match
' the service's. The serializer writes a member's name rather than its number, so renaming a
' member changes what is sent, while renumbering changes only values used inside this program.
' Only members marked EnumMember can be serialized, so an integer cast to one of these types that
' matches no member fails when sent.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization

Namespace WCF_FE
    ''' <summary>
    ''' Member names are ISO 4217 alphabetic currency codes. The numbers are only their position,
    ''' with CRC and USD first and the rest alphabetical from AED, so they are not ISO numeric
    ''' codes, and an ISO numeric value must not be cast to this type.
    ''' </summary>
    <DataContract(Name:="Moneda", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"), GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Enum Moneda
        ''' <summary>
        ''' As the 0 member, CRC is what any Moneda field holds when never assigned, so an unset
        ''' currency goes out as CRC rather than failing.
        ''' </summary>
        <EnumMember()>
        CRC = 0
        ''' <summary>
        ''' USD is 1, outside the alphabetical run that follows.
        ''' </summary>
        <EnumMember()>
        USD = 1
        <EnumMember()>
        AED = 2
        <EnumMember()>
        AFN = 3
        <EnumMember()>
        ALL = 4
        <EnumMember()>
        AMD = 5
        <EnumMember()>
        ANG = 6
        <EnumMember()>
        AOA = 7
        <EnumMember()>
        ARS = 8
        <EnumMember()>
        AUD = 9
        <EnumMember()>
        AWG = 10
        <EnumMember()>
        AZN = 11
        <EnumMember()>
        BAM = 12
        <EnumMember()>
        BBD = 13
        <EnumMember()>
        BDT = 14
        <EnumMember()>
        BGN = 15
        <EnumMember()>
        BHD = 16
        <EnumMember()>
        BIF = 17
        <EnumMember()>
        BMD = 18
        <EnumMember()>
        BND = 19
        <EnumMember()>
        BOB = 20
        <EnumMember()>
        BOV = 21
        <EnumMember()>
        BRL = 22
        <EnumMember()>
        BSD = 23
        <EnumMember()>
        BTN = 24
        <EnumMember()>
        BWP = 25
        <EnumMember()>
        BYR = 26
        <EnumMember()>
        BZD = 27
        <EnumMember()>
        CAD = 28
        <EnumMember()>
        CDF = 29
        <EnumMember()>
        CHE = 30
        <EnumMember()>
        CHF = 31
        <EnumMember()>
        CHW = 32
        <EnumMember()>
        CLF = 33
        <EnumMember()>
        CLP = 34
        <EnumMember()>
        CNY = 35
        <EnumMember()>
        COP = 36
        <EnumMember()>
        COU = 37
        <EnumMember()>
        CUC = 38
        <EnumMember()>
        CUP = 39
        <EnumMember()>
        CVE = 40
        <EnumMember()>
        CZK = 41
        <EnumMember()>
        DJF = 42
        <EnumMember()>
        DKK = 43
        <EnumMember()>
        DOP = 44
        <EnumMember()>
        DZD = 45
        <EnumMember()>
        EGP = 46
        <EnumMember()>
        ERN = 47
        <EnumMember()>
        ETB = 48
        ''' <summary>
        ''' Converting gives the position, e.g. CInt(Moneda.EUR) is 49; a stored number converts
        ''' back to the same currency only while no member is inserted before it.
        ''' </summary>
        <EnumMember()>
        EUR = 49
        <EnumMember()>
        FJD = 50
        <EnumMember()>
        FKP = 51
        <EnumMember()>
        GBP = 52
        <EnumMember()>
        GEL = 53
        <EnumMember()>
        GHS = 54
        <EnumMember()>
        GIP = 55
        <EnumMember()>
        GMD = 56
        <EnumMember()>
        GNF = 57
        <EnumMember()>
        GTQ = 58
        <EnumMember()>
        GYD = 59
        <EnumMember()>
        HKD = 60
        <EnumMember()>
        HNL = 61
        <EnumMember()>
        HRK = 62
        <EnumMember()>
        HTG = 63
        <EnumMember()>
        HUF = 64
        <EnumMember()>
        IDR = 65
        <EnumMember()>
        ILS = 66
        <EnumMember()>
        INR = 67
        <EnumMember()>
        IQD = 68
        <EnumMember()>
        IRR = 69
        <EnumMember()>
        ISK = 70
        <EnumMember()>
        JMD = 71
        <EnumMember()>
        JOD = 72
        <EnumMember()>
        JPY = 73
        <EnumMember()>
        KES = 74
        <EnumMember()>
        KGS = 75
        <EnumMember()>
        KHR = 76
        <EnumMember()>
        KMF = 77
        <EnumMember()>
        KPW = 78
        <EnumMember()>
        KRW = 79
        <EnumMember()>
        KWD = 80
        <EnumMember()>
        KYD = 81
        <EnumMember()>
        KZT = 82
        <EnumMember()>
        LAK = 83
        <EnumMember()>
        LBP = 84
        <EnumMember()>
        LKR = 85
        <EnumMember()>
        LRD = 86
        <EnumMember()>
        LSL = 87
        <EnumMember()>
        LYD = 88
        <EnumMember()>
        MAD = 89
        <EnumMember()>
        MDL = 90
        <EnumMember()>
        MGA = 91
        <EnumMember()>
        MKD = 92
        <EnumMember()>
        MMK = 93
        <EnumMember()>
        MNT = 94
        <EnumMember()>
        MOP = 95
        <EnumMember()>
        MRO = 96
        <EnumMember()>
        MUR = 97
        <EnumMember()>
        MVR = 98
        <EnumMember()>
        MWK = 99
        <EnumMember()>
        MXN = 100
        <EnumMember()>
        MXV = 101
        <EnumMember()>
        MYR = 102
        <EnumMember()>
        MZN = 103
        <EnumMember()>
        NAD = 104
        <EnumMember()>
        NGN = 105
        <EnumMember()>
        NIO = 106
        <EnumMember()>
        NOK = 107
        <EnumMember()>
        NPR = 108
        <EnumMember()>
        NZD = 109
        <EnumMember()>
        OMR = 110
        <EnumMember()>
        PAB = 111
        <EnumMember()>
        PEN = 112
        <EnumMember()>
        PGK = 113
        <EnumMember()>
        PHP = 114
        <EnumMember()>
        PKR = 115
        <EnumMember()>
        PLN = 116
        <EnumMember()>
        PYG = 117
        <EnumMember()>
        QAR = 118
        <EnumMember()>
        RON = 119
        <EnumMember()>
        RSD = 120
        <EnumMember()>
        RUB = 121
        <EnumMember()>
        RWF = 122
        <EnumMember()>
        SAR = 123
        <EnumMember()>
        SBD = 124
        <EnumMember()>
        SCR = 125
        <EnumMember()>
        SDG = 126
        <EnumMember()>
        SEK = 127
        <EnumMember()>
        SGD = 128
        <EnumMember()>
        SHP = 129
        <EnumMember()>
        SLL = 130
        <EnumMember()>
        SOS = 131
        <EnumMember()>
        SRD = 132
        <EnumMember()>
        SSP = 133
        <EnumMember()>
        STD = 134
        <EnumMember()>
        SVC = 135
        <EnumMember()>
        SYP = 136
        <EnumMember()>
        SZL = 137
        <EnumMember()>
        THB = 138
        <EnumMember()>
        TJS = 139
        <EnumMember()>
        TMT = 140
        <EnumMember()>
        TND = 141
        <EnumMember()>
        TOP = 142
        <EnumMember()>
        TTD = 143
        <EnumMember()>
        TWD = 144
        <EnumMember()>
        TZS = 145
        <EnumMember()>
        UAH = 146
        <EnumMember()>
        UGX = 147
        <EnumMember()>
        USN = 148
        <EnumMember()>
        UYI = 149
        <EnumMember()>
        UYU = 150
        <EnumMember()>
        UZS = 151
        <EnumMember()>
        VEF = 152
        <EnumMember()>
        VND = 153
        <EnumMember()>
        VUV = 154
        <EnumMember()>
        WST = 155
        <EnumMember()>
        XAF = 156
        <EnumMember()>
        XCD = 157
        <EnumMember()>
        XDR = 158
        <EnumMember()>
        XOF = 159
        <EnumMember()>
        XPF = 160
        <EnumMember()>
        XSU = 161
        <EnumMember()>
        XUA = 162
        <EnumMember()>
        YER = 163
        <EnumMember()>
        ZAR = 164
        <EnumMember()>
        ZMW = 165
        ''' <summary>
        ''' ZWL closes the list at 166. A new currency appended as 167 keeps every existing number
        ''' unchanged, and its name must also be known to the receiving side, since an unknown name
        ''' fails to deserialize.
        ''' </summary>
        <EnumMember()>
        ZWL = 166
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0, the value of an unset field of this type, is not a member and
    ''' cannot be serialized; a SituacionComprobante field must be set before sending.
    ''' </summary>
    <DataContract(Name:="SituacionComprobante", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"), GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Enum SituacionComprobante
        <EnumMember()>
        Normal = 1
        ''' <summary>
        ''' The member name is the value sent, so it must stay spelled exactly as it is to match the
        ''' service.
        ''' </summary>
        <EnumMember()>
        Contigencia = 2
        <EnumMember()>
        SinInternet = 3
    End Enum

    ''' <summary>
    ''' FA is 0 and so the value of an unset field, which means an unassigned document type goes out
    ''' as FA.
    ''' </summary>
    <DataContract(Name:="TipoDocumento", [Namespace]:="http://schemas.datacontract.org/2004/07/WELVAVEX.FE.Servicio"), GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
    Public Enum TipoDocumento
        <EnumMember()>
        FA = 0
        <EnumMember()>
        NC = 1
        <EnumMember()>
        ND = 2
        <EnumMember()>
        TQ = 3
        ''' <summary>
        ''' The numbers skip 4 to 8; an integer in that range cast to TipoDocumento matches no
        ''' member and fails when serialized.
        ''' </summary>
        <EnumMember()>
        FEE = 9
    End Enum
End Namespace
