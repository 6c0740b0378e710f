Namespace Updates

    ''' <summary>
    ''' アップデータの進行段階。ダウンロード → 検証 → 適用。
    ''' </summary>
    Public Enum UpdateStage
        ''' <summary>
        ''' Members follow the run order: download, then verify, then apply.
        ''' </summary>
        Downloading
        Verifying
        Applying
    End Enum

End Namespace
