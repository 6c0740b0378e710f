''' <summary>
''' Holds the product's identity and contact strings as Friend constants, usable anywhere in the
''' assembly.
''' </summary>
Module ProductInfo
    Friend Const ProductName As String = "ZalriVan Keirin"
    Friend Const Seller As String = "株式会社サンプル商会"
    Friend Const SupportEmail As String = "support@keirin-vendor.example"
    Friend Const HomePageUrl As String = "https://keirin-vendor.example/keirin/"
End Module
