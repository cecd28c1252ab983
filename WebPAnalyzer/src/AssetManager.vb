Public Enum AssetSortOrder
    ''' <summary>The largest saving first.</summary>
    as_Savings
End Enum

''' <summary>
''' The images of the page being analysed. WebPPageHandler adds them on the engine's thread while
''' frmMain reads them on the UI thread, so every member locks the list.
''' </summary>
Public Class AssetManager
    Private ReadOnly _assets As New List(Of AssetInfo)

    ''' <summary>Starts a new set, for a new page.</summary>
    Public Sub clearAssets()
        SyncLock _assets
            _assets.Clear()
        End SyncLock
    End Sub

    Public Sub addAsset(asset As AssetInfo)
        SyncLock _assets
            _assets.Add(asset)
        End SyncLock
    End Sub

    Public Function getAllAssets(sortOrder As AssetSortOrder) As List(Of AssetInfo)
        SyncLock _assets
            Return _assets.OrderByDescending(Function(a) a.savings).ToList()
        End SyncLock
    End Function
End Class
