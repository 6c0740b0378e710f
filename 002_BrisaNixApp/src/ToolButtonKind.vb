''' <summary>ツール一覧のボタンの種別。</summary>
Friend Enum ToolButtonKind
    ''' <summary>
    ''' As the first member, Primary has value 0, so any unassigned ToolButtonKind defaults to it.
    ''' </summary>
    Primary
    View
    Quiet
End Enum
