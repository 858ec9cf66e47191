Namespace SystemSupport

    ''' <summary>
    ''' Allowed only on assemblies; with AllowMultiple left at its default, at most one can be
    ''' applied, which matches the constructor reading only the first result.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class YearVersionAttribute
        Inherits Attribute

        Private _year As Int32

        Public Sub New(year As Int32)
            _year = year
        End Sub

        Public ReadOnly Property Year() As Int32
            Get
                Return _year
            End Get
        End Property
    End Class

    Public NotInheritable Class VersionInfo

        Private _fi As System.Diagnostics.FileVersionInfo
        ''' <summary>
        ''' Kept when the assembly carries no YearVersionAttribute.
        ''' </summary>
        Private _year As Integer = 2010
        ''' <summary>
        ''' General class constructor
        ''' </summary>
        Public Sub New()
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()         ' Get executing assembly (this program).
            Dim attributes() As Object = assembly.GetCustomAttributes(GetType(YearVersionAttribute), True)
            ' Both the null check and the TryCast leave _year at its initial value, instead of
            ' failing, when the attribute is absent.
            If (Not (attributes) Is Nothing AndAlso (attributes.Length > 0)) Then
                Dim a As YearVersionAttribute = TryCast(attributes(0), YearVersionAttribute)
                If Not (a Is Nothing) Then
                    _year = a.Year
                End If
            End If
            ' Location is the path of the loaded assembly file; that file's version resource
            ' supplies ProductName and FileVersion.
            _fi = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location)          ' Get FileVersionInfo object.

        End Sub

        ''' <summary>
        ''' Gets version summary including file version
        ''' </summary>
        Public Shared ReadOnly Property Summary() As String
            Get
                Dim v As New VersionInfo()
                Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1}", v.Name, v.Version)
            End Get
        End Property

        Public Shared ReadOnly Property FileVersion() As String
            Get
                Dim v As New VersionInfo()
                Return v.Version
            End Get
        End Property

        ''' <summary>Gets the copyright year from the assembly's YearVersion attribute.</summary>
        ''' <remarks>Returns 2010 if the attribute is not present.</remarks>
        Public ReadOnly Property Year() As Integer
            Get
                Return _year
            End Get
        End Property

        ''' <summary>Gets the product name.</summary>
        Private ReadOnly Property Name() As String
            Get
                Return _fi.ProductName
            End Get
        End Property

        ''' <summary>
        ''' Gets four point four component file version. Typically includes: [major].[minor].[build].[rev]
        ''' </summary>
        Public ReadOnly Property Version() As String
            Get
                Return _fi.FileVersion
            End Get
        End Property

        ''' <summary>
        ''' Gets only the three most significant version components.
        ''' </summary>
        Public ReadOnly Property CanonicalVersion() As String
            Get
                Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}.{2}", _fi.FileMajorPart, _fi.FileMinorPart, _fi.FileBuildPart)
            End Get
        End Property

        Public Shared Function OSVersionShort() As String
            ' The replacements run in order. "Microsoft Windows NT 6.1.7601 Service Pack 1" loses
            ' both words, has its double space collapsed and "Service Pack" shortened. It then
            ' loses the spaces after "SP" and "NT" and is trimmed, giving "NT6.1.7601 SP1".
            Return VersionInfo.OSVersion().Replace("Microsoft", String.Empty).Replace("Windows", String.Empty).Replace("  ", " ").Replace("Service Pack", "SP").Replace("SP ", "SP").Replace("NT ", "NT").Trim
        End Function

        ''' <summary>
        ''' Gets the current operating system.
        ''' </summary>
        Public Shared Function OSVersion() As String
            Dim i As System.OperatingSystem = System.Environment.OSVersion
            Dim s As String

            Select Case i.Platform
                Case PlatformID.Win32NT
                    ' Major 4 and earlier share one label, and major 5 is named by its minor
                    ' number. Major 6 keeps the full VersionString, which OSVersionShort then
                    ' abbreviates; any later major falls back to the plain numeric version.
                    If (i.Version.Major <= 4) Then
                        s = "WinNT"
                    ElseIf (i.Version.Major = 5) Then
                        Select Case i.Version.Minor
                            Case 0
                                s = "Win2K"
                            Case 1
                                s = "WinXP"
                            Case 2
                                s = "Win2K3"
                            Case 3
                                s = "Win3?"
                            Case Else
                                s = i.Version.ToString
                        End Select
                    ElseIf i.Version.Major = 6 Then
                        s = i.VersionString
                    Else
                        s = i.Version.ToString
                    End If
                Case PlatformID.Win32Windows
                    ' This family is told apart by minor number alone (0, 10 or 90); any other
                    ' minor yields the numeric version.
                    Select Case i.Version.Minor
                        Case 0
                            s = "Win95"
                        Case 10
                            s = "Win98"
                        Case 90
                            s = "WinME"
                        Case Else
                            s = i.Version.ToString
                    End Select
                Case Else
                    ' Any platform other than the two Windows families gets only the numeric
                    ' version.
                    s = i.Version.ToString
            End Select

            Return s
        End Function
    End Class

End Namespace
