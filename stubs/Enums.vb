' Stand-in for the host platform, written from the project's calls: the enums the code names,
' with the value names it uses.

Namespace Foxtable

    Public Enum MergeModeEnum
        Standard
        CustomMerge
        Row
        All
        Any
        Always
        StartColumn
        RestrictRows
        Self
    End Enum

    Public Enum TextAlignEnum
        Center
        MiddleCenter
        Right
        BottomRight
        RightCenter
    End Enum

    Public Enum AggregateEnum
        Sum
    End Enum

    ''' <summary>None (no grouping) is the value of a group defined without one.</summary>
    Public Enum DateGroupEnum
        None
        Year
        Quarter
        Month
        Week
    End Enum

    ''' <summary>The code also sets the style as the integers 0 to 5; the names go with those numbers.</summary>
    Public Enum VisualStyleEnum
        Office2007Blue = 0
        Style1 = 1
        Style2 = 2
        Origin = 3
        Energy = 4
        Office2010Gray = 5
    End Enum

    ''' <summary>The code treats type 0 as the developer.</summary>
    Public Enum UserTypeEnum
        Developer = 0
        User = 1
    End Enum

    Public Enum BooleanEnum
        [False] = 0
        [True] = 1
    End Enum

    Public Enum StripTypeEnum2
        ContextMenu
    End Enum

    Public Enum StripItemTypeEnum
        Button
    End Enum

    Public Enum ADOXType
        [String]
        Text
        Memo
        [DateTime]
        [Byte]
        [Short]
        [Integer]
        [Long]
        [Single]
        [Double]
        [Decimal]
        [Boolean]
    End Enum

End Namespace
