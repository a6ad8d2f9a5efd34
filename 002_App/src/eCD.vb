''' <summary>
''' Enumeration whose first two members are fixed at 1 and 2, with the rest following in order as 3
''' through 8.
''' </summary>
Public Enum eCD
    登録順番 = 1
    生成時刻 = 2
    イベントID
    年
    月
    時
    丸め時
    日
End Enum
