' Quarter numbers: No is 0, so Q1 to Q4 equal 1 to 4.
Namespace IDEP.Types
    Public Enum Quarter As Integer
        No
        Q1
        Q2
        Q3
        Q4
    End Enum
End Namespace
