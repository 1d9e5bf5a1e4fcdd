' Stand-in (replacement) for the maker's base library: the shared enums its callers use.

''' <summary>Result of a create call: OK = done, Cancel = nothing done (already exists), Failed = error.</summary>
Public Enum ThreeStateReturnEnum
    Failed = 0
    OK = 1
    Cancel = -1
End Enum

''' <summary>A Boolean that may also be unknown (NotSet is the same state).</summary>
Public Enum BooleanThreeStateEnum
    [False] = 0
    [True] = 1
    Unknown = -1
    NotSet = -1
End Enum

Public Class clsEnums

    ''' <summary>Which part CutString cuts off (Left/Right) and from which end it searches the separator.</summary>
    Public Enum CutStringLeftRightEnum
        LeftFromLeft
        RightFromLeft
        LeftFromRight
        RightFromRight
    End Enum

    ''' <summary>Same numbers as vbOK / vbCancel.</summary>
    Public Enum DialogResultEnum
        Ok = 1
        Cancel = 2
    End Enum

    ''' <summary>How a form is shown: not at all, non-modal, or modal (ShowAsDialog and ModalDiaolg are the same).</summary>
    Public Enum ShowFormMode
        NoShow = 0
        Show = 1
        ShowAsDialog = 2
        ModalDiaolg = 2
    End Enum

    ''' <summary>Chooses the message box's icon: none, error, or exclamation for a notice that must be confirmed.</summary>
    Public Enum OkProtectionLevelEnum
        NoProtection = 0
        Standard = 1
        OkProtection = 2
    End Enum

    ''' <summary>Same number as System.Diagnostics.ProcessWindowStyle.</summary>
    Public Enum ProcessWindowStyleEnum
        Normal = 0
    End Enum
End Class
