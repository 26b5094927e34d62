''' <summary>
''' 剖面方向枚舉
''' </summary>
Public Enum SectionDirection
    上 = 0
    下 = 1
    左 = 2
    右 = 3
    未選擇 = -1
End Enum
