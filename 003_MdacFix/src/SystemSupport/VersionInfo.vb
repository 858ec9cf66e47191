' Reports version details of the running assembly and of the operating system.
' YearVersionAttribute, applied to the assembly, supplies a year that VersionInfo reads in its
' constructor, together with the assembly file's version resource. Each call to a shared property
' builds a fresh VersionInfo. OSVersion names the Windows release from Environment.OSVersion, and
' OSVersionShort condenses that text.
Imports System.Globalization
Imports System.Reflection

Namespace SystemSupport
<AttributeUsage(AttributeTargets.Assembly)> _
Public NotInheritable Class YearVersionAttribute
  Inherits Attribute

  Private _year As Integer

  Public Sub New(ByVal year As Integer)
    _year = year
  End Sub

  Public ReadOnly Property Year() As Integer
    Get
      Return _year
    End Get
  End Property

End Class

Public NotInheritable Class VersionInfo

  Private _fi As FileVersionInfo
  ''' <summary>
  ''' This value is kept when the assembly carries no YearVersionAttribute.
  ''' </summary>
  Private _year As Integer = 2010

  Public Sub New()
    Dim executing As Assembly = Assembly.GetExecutingAssembly()
    ' Only the first attribute found is used; inherited attributes are included in the search.
    Dim attributes As Object() = executing.GetCustomAttributes(GetType(YearVersionAttribute), True)
    If (attributes IsNot Nothing) AndAlso (attributes.Length > 0) Then
      Dim yearAttribute As YearVersionAttribute = TryCast(attributes(0), YearVersionAttribute)
      If (yearAttribute IsNot Nothing) Then _year = yearAttribute.Year
    End If
    _fi = System.Diagnostics.FileVersionInfo.GetVersionInfo(executing.Location)
  End Sub

  Public Shared ReadOnly Property Summary() As String
    Get
      Dim vi As New VersionInfo()
      Return (String.Format(CultureInfo.InvariantCulture, "{0} {1}", vi.Name, vi.Version))
    End Get
  End Property

  Public Shared ReadOnly Property FileVersion() As String
    Get
      Dim vi As New VersionInfo()
      Return (vi.Version)
    End Get
  End Property

  Public ReadOnly Property Year() As Integer
    Get
      Return _year
    End Get
  End Property

  Private ReadOnly Property Name() As String
    Get
      Return (_fi.ProductName)
    End Get
  End Property

  Public ReadOnly Property Version() As String
    Get
      Return (_fi.FileVersion)
    End Get
  End Property

  Public ReadOnly Property CanonicalVersion() As String
    Get
      Return (String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _fi.FileMajorPart, _fi.FileMinorPart, _fi.FileBuildPart))
    End Get
  End Property

  Public Shared Function OSVersionShort() As String
    ' For example, "Microsoft Windows NT 6.0 Service Pack 1" first loses both names, leaving "  NT
    ' 6.0 Service Pack 1", and the double space collapses. Then "Service Pack 1" becomes "SP1" and
    ' "NT 6.0" becomes "NT6.0", and trimming gives "NT6.0 SP1".
    Return (OSVersion().Replace("Microsoft", String.Empty).Replace("Windows", String.Empty).Replace("  ", " ").Replace("Service Pack", "SP").Replace("SP ", "SP").Replace("NT ", "NT").Trim())
  End Function

  Public Shared Function OSVersion() As String
    Dim osInfo As OperatingSystem = Environment.OSVersion
    Select Case osInfo.Platform
      Case PlatformID.Win32Windows
        ' A Win9x minor version not listed here falls out of both Select blocks and returns the
        ' bare version number.
        Select Case osInfo.Version.Minor
          Case 0
            Return "Win95"
          Case 10
            Return "Win98"
          Case 90
            Return "WinME"
          Case Else
        End Select
      Case PlatformID.Win32NT
        ' For major 5, minors outside 0 to 3 return the version number. Major 6 returns the
        ' runtime's full version string, which includes any service pack. A major above 6 falls
        ' through to the bare version number.
        If osInfo.Version.Major <= 4 Then Return ("WinNT")
        If (osInfo.Version.Major = 5) Then
          Select Case osInfo.Version.Minor
            Case 0
              Return "Win2K"
            Case 1
              Return "WinXP"
            Case 2
              Return "Win2K3"
            Case 3
              Return "Win3?"
            Case Else
          End Select
          Return osInfo.Version.ToString()
        ElseIf (osInfo.Version.Major = 6) Then
          Return osInfo.VersionString
        End If
      Case Else
    End Select
    Return osInfo.Version.ToString()
  End Function
End Class
End Namespace
