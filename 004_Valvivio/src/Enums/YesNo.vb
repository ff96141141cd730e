' Yes is 1 and No is 0, so an unset YesNo is No.
Namespace Enums
Public Enum YesNo
    [Yes] = 1
    [No] = 0
End Enum
End Namespace
