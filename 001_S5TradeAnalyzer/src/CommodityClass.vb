''' <summary>
''' The contracts the user has opened, keyed by symbol.
''' </summary>
Public Class CommodityClass
    ''' <summary>
    ''' A Collection of Commodity, keyed by Commodity.Symbol.
    ''' </summary>
    Public CommodityList As New Collection

    Public Sub Add(ByVal xcomm As Commodity)
        CommodityList.Add(xcomm, xcomm.Symbol)
    End Sub
End Class
