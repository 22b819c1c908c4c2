' Stand-in for the OLE font type that the GIS host's symbols take: only what TestLayer calls.
Namespace stdole

    Public Interface IFontDisp
        Property Name As String
        Property Size As Decimal
    End Interface

    Public Class StdFont
        Implements IFontDisp
        Public Property Name As String Implements IFontDisp.Name
        Public Property Size As Decimal Implements IFontDisp.Size
    End Class

End Namespace
