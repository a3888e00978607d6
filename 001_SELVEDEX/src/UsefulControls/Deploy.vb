Namespace UsefulControls
''' <summary>
''' 配置列挙
''' </summary>
Public Enum Deploy
    ''' <summary>
    ''' 横方向に並ぶ
    ''' </summary>
    Horizontal
    ''' <summary>
    ''' 縦方向に並ぶ
    ''' </summary>
    Vertical
    ''' <summary>
    ''' 要素が上に配置される
    ''' </summary>
    Top
    ''' <summary>
    ''' 要素が下に配置される
    ''' </summary>
    Bottom
    ''' <summary>
    ''' 要素が左に配置される
    ''' </summary>
    Left
    ''' <summary>
    ''' 要素が右に配置される
    ''' </summary>
    Right
End Enum
End Namespace
