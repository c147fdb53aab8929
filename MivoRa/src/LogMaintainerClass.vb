''' <summary>
''' Created once in BannerShared; nothing calls a member of it yet.
''' </summary>
Public Class LogMaintainerClass
End Class
