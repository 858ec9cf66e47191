Option Strict On
Option Explicit On 

Namespace CN8
''' <summary>
''' Shared table names only; the private constructor blocks instantiation.
''' </summary>
Public NotInheritable Class Constants
  'ตารางรหัส CN8 แบบอธิบายตัวเอง
  Public Const SelfExplanatoryTable As String = "SelfExpText"
  'ตารางรหัส CN8 แบบทางการ
  Public Const OfficialTable As String = "OfficialText"

  Private Sub New()
    'ป้องกันการ New
  End Sub
End Class
End Namespace
