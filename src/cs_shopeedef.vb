''' <summary>
''' Holds fixed strings for the marketplace channel: keys, bracketed display names, a five-character
''' code, and parenthesized tags for convenience-store chains and delivery modes. Several constants
''' share a value, such as pub_蝦皮_key and pub_E蝦皮, pub_Name蝦皮 and pub_Name蝦皮New, or the two 24h
''' names. A comparison against these strings cannot tell such members apart.
''' </summary>
Public Class cs_shopeedef
    ''' <summary>
    ''' ShopeekEY
    ''' </summary>
    Public Const pub_蝦皮_key As String = "shopee"
    Public Const pub_蝦皮顧客_key As String = "【蝦皮帳號】"
    Public Const pub_E蝦皮 As String = "shopee"
    Public Const pub_E蝦皮New As String = "shopee_"
    Public Const pub_E蝦皮24h As String = "shopee_24h"
    Public Const pub_E蝦皮24h非寄倉 As String = "shopee_24h(非寄倉)"
    Public Const pub_E蝦皮_API As String = "shopee_API"

    Public Const pub_Name蝦皮 As String = "【蝦皮】"
    Public Const pub_Name蝦皮New As String = "【蝦皮】"
    Public Const pub_Name蝦皮24h As String = "【蝦皮24h】"
    Public Const pub_Name蝦皮24h非寄倉 As String = "【蝦皮24h】"
    Public Const pub_Name蝦皮API As String = "【蝦皮API】"

    Public Const pub_E蝦皮_code As String = "00001"

    Public Const Pub_711_便利店 As String = "(7-11)"
    Public Const Pub_全家_便利店 As String = "(FamilyMart)"
    Public Const Pub_萊爾富_便利店 As String = "(Hi-Life)"
    Public Const Pub_OK_便利店 As String = "(OKmart)"

    Public Const Pub_蝦皮_便利店 As String = "(shopeeShopToShop)"
    Public Const Pub_蝦皮_宅配 As String = "(shopeehomeToShop)"

    Public Const Pub_蝦皮_黑貓 As String = "(shopeeTcat)"
    Public Const Pub_蝦皮_嘉里 As String = "(shopeeKerry)"
    Public Const Pub_蝦皮_店到家宅配 As String = "(shopeeShopToUser)"

End Class
