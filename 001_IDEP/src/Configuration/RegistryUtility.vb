Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace Configuration
    Public NotInheritable Class RegistryUtility
        Private Sub New()
        End Sub
#If Not DUMP_TOOL Then
        Private Shared Function HandleCommonExceptions(ByVal ex As Exception, ByVal ParamArray parameters() As Object) As Boolean
            If TypeOf ex Is ArgumentNullException Then
                EH.Handler.Report(ex, parameters)
                EH.Handler.Ignore(ex)
            ElseIf TypeOf ex Is ArgumentException Then
                EH.Handler.Report(ex, parameters)
                EH.Handler.Ignore(ex)
            ElseIf TypeOf ex Is UnauthorizedAccessException Then
                EH.Handler.Report(ex, parameters)
                EH.Handler.Ignore(ex)
            ElseIf TypeOf ex Is ObjectDisposedException Then
                EH.Handler.Log(ex, parameters)
                EH.Handler.Ignore(ex)
            ElseIf TypeOf ex Is Security.SecurityException Then
                EH.Handler.Report(ex, parameters) ' execution engine denied permission to open key with "rw" permission
            ElseIf EH.Handler.IsCritical(ex) Then
                EH.Handler.Report(ex, parameters)
                Return False
            End If
            Return True
        End Function
#End If
        ' HKEY_LOCAL_MACHINE stuff

        ''' <summary>
        ''' Returns a string value for a path below HKEY_LOCAL_MACHINE.
        ''' </summary>
        ''' <param name="name">Subkey path for reading settings.</param>
        ''' <param name="value">Name of key whose value is to be retrieved. <b>null</b> for default value.</param>
        ''' <returns>Value whose name was provided, <b>null</b> if there was any exception.</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function GetStringFromLocalMachine(ByVal name As String, ByVal value As String) As String
            Try
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(name)

                If key Is Nothing Then
                    Return Nothing
                Else
                    Dim retVal As Object = key.GetValue(value, Nothing)
                    key.Close()
                    If retVal Is Nothing Then
                        Return Nothing
                    Else
                        Return retVal.ToString
                    End If
                End If
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, name, value) Then Throw New EH.AppException(ex, name, value)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Determines if a specific subkey does not exist below HKEY_LOCAL_MACHINE. 
        ''' Ignores any errors or exceptions.
        ''' </summary>
        ''' <param name="name">A path to a subkey below HKEY_LOCAL_MACHINE.</param>
        ''' <returns>TRUE if subkey exists; FALSE if subkey does not exist.</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function KeyExistsInLocalMachine(ByVal name As String) As Boolean
            Dim key As RegistryKey = Nothing
            Try
                key = Registry.LocalMachine.OpenSubKey(name)
                Return (key IsNot Nothing)
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, name, Nothing) Then Throw New EH.AppException(ex, name, Nothing)
                Return False
            Finally
                If key IsNot Nothing Then key.Close()
            End Try
        End Function
        ''' <summary>
        ''' Sets a registry value below HKEY_LOCAL_MACHINE.
        ''' </summary>
        ''' <param name="name">Path to a valid subkey below HKEY_LOCAL_MACHINE.</param>
        ''' <param name="valueName">A string name in an existing subkey whose value will change or be created.</param>
        ''' <param name="value">An integer to set as a DWORD registry value. In C#
        ''' and C++, 0 = FALSE, 1 = TRUE, and no other value is expected.</param>
        ''' <returns><b>TRUE</b> if the operation was successful, FALSE if not.</returns>
        Public Shared Function SetInLocalMachine(ByVal name As String, ByVal valueName As String, ByVal value As Integer) As Boolean
            Try
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(name, True)
                If key Is Nothing Then Return False 'The parent key does not exist.
                key.SetValue(valueName, value, RegistryValueKind.DWord)
                key.Close()
                Return True 'SetValue will handle creating the requested value if necessary.
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, name, valueName, value) Then Throw New EH.AppException(ex, name, valueName, value)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Gets the default value of the key. In other words the value under 
        ''' no name in the same subkey. To do otherwise would be strange.
        ''' </summary>
        ''' <param name="name">A path to a subkey below HKEY_LOCAL_MACHINE.</param>
        ''' <returns>If subkey exists and the value is a string, that's the answer. 
        ''' Otherwise, return <b>null</b>.</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function GetDefaultValueFromLocalMachine(ByVal name As String) As String
            Return GetStringFromLocalMachine(name, Nothing)
        End Function
#Region "HKEY CURRENT USER"

        ''' <summary>
        ''' Reads the registry for a single value for the current user. Would use
        ''' mostly for preferences.
        ''' </summary>
        ''' <param name="section">A path to an existing subkey.</param>
        ''' <param name="name">A name of a key whose value is requested.</param>
        ''' <param name="defaultValue">A value to return if the value did not exist in the key.</param>
        ''' <returns>The value if successful, otherwise null.</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function GetSetting(ByVal section As String, ByVal name As String, ByVal defaultValue As Object) As Object
            Try
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(section)
                If key Is Nothing Then
                    Return Nothing
                End If
                Dim retVal As Object = key.GetValue(name, defaultValue)
                key.Close()
                Return retVal
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, section, name, defaultValue) Then Throw New EH.AppException(ex, section, name, defaultValue)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Save a value to the registry for the calling user without checking for success.
        ''' Can be used to store common preferences.
        ''' </summary>
        ''' <param name="section">subkey path (probably) of the application
        ''' </param>
        ''' <param name="name">name of the value within the subkey
        ''' </param>
        ''' <param name="value">value to save as string</param>
        ''' <returns>TRUE if successful, otherwise FALSE
        ''' </returns>
        ''' <remarks>
        ''' If value is null, deletes the value with that name from the regkey.
        ''' This behaviour may or may not make sense in your circumstances.
        ''' Handles any common exception except symbol not found.
        ''' </remarks>
        Public Shared Function SaveSetting(ByVal section As String, ByVal name As String, ByVal value As Object) As Boolean
            Dim key As RegistryKey = Nothing
            Try
                key = Registry.CurrentUser.OpenSubKey(section, True)
                If key Is Nothing Then key = Registry.CurrentUser.CreateSubKey(section)
                If key IsNot Nothing Then
                    If value Is Nothing Then
                        key.DeleteValue(name, False)
                    Else
                        key.SetValue(name, value)
                    End If
                End If

                Return True
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, section, name, value) Then Throw New EH.AppException(ex, section, name, value)
                Return False
            Finally
                If key IsNot Nothing Then key.Close()
            End Try
        End Function

        ''' <summary>
        ''' Deletes the Registry regkey (folder) and all its sub keys and values.
        ''' </summary>
        ''' <param name="section">subkey path (probably) of the application
        ''' </param>
        ''' <param name="name">a regkey (which may contain further subkeys) name 
        ''' </param>
        ''' <returns>TRUE if everything worked out OK, otherwise any error,
        ''' either through permissions or logical problems,
        ''' will fail the method silently and return FALSE.
        ''' </returns>
        ''' <remarks>Handles any common exception except symbol not found. This library
        ''' generally has undocumented behavior. Don't trust this function with data that
        ''' might be important.
        ''' </remarks>
        Public Shared Function Delete(ByVal section As String, ByVal name As String) As Boolean
            Dim key As RegistryKey = Nothing
            Try
                key = Registry.CurrentUser.OpenSubKey(section, True)
                If key Is Nothing Then
                    Return True
                Else
                    Dim subKey As RegistryKey = key.OpenSubKey(name)
                    If subKey IsNot Nothing Then
                        subKey.Close()
                        key.DeleteSubKeyTree(name)
                    End If
                    Return True
                End If
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, section, name) Then Throw New EH.AppException(ex, section, name)
                Return False
            Finally
                If key IsNot Nothing Then key.Close()
            End Try
        End Function

        ''' <summary>
        ''' Delete a single leaf name from the utilities folder
        ''' </summary>
        ''' <param name="section">subkey path (probably) of the application
        ''' </param>
        ''' <param name="name">setting name to delete
        ''' </param>
        ''' <returns>TRUE if everything worked out OK, otherwise FALSE</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function DeleteValue(ByVal section As String, ByVal name As String) As Boolean
            Try
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(section, True)
                If key IsNot Nothing Then
                    key.DeleteValue(name, False)
                    key.Close()
                    Return True
                End If
                Return False
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, section, name) Then Throw New EH.AppException(ex, section, name)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Get the value names for the requested section
        ''' </summary>
        ''' <param name="section">subkey path (probably) of the application
        ''' </param>
        ''' <returns>a string array of names corresponding to the values within the key</returns>
        ''' <remarks>Handles any common exception except symbol not found.</remarks>
        Public Shared Function GetValueNames(ByVal section As String) As String()
            Try
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(section, False)
                If key Is Nothing Then
                    Return Nothing
                End If
                Dim retVal() As String = key.GetValueNames
                key.Close()
                Return retVal
            Catch ex As Exception
                If Not HandleCommonExceptions(ex, section) Then Throw New EH.AppException(ex, section)
                Return Nothing
            End Try
        End Function

#End Region
        ''' <summary>
        '''This function emulates the behaviour of the Tools->Options->Environment->Fonts and Colors dialog, in that it writes
        '''all colours in the same string format. Basically, RRGGBB for ordinary colours, and a word (or word plus number)
        '''for system colours, such as Control or DarkMagenta+23.
        ''' </summary>
        ''' <param name="value">A colour object. The system can represent many colours
        ''' either as ARGB values (Red, Green, and Blue components plus Alpha (level of
        ''' transparency) or as one of a hundred or so named colours such as "DarkViolet".
        ''' Names are not case sensitive. Black can be Black or #000000 or Color.Black. The additional
        ''' word "Dark" can be added to make the colour variation in perceived light swing in the 
        ''' "dark" direction - conceptually removing light. This system goes well beyond the
        ''' capabilities of these functions and the regular registry.</param>
        ''' <returns>A string representation of the colour that can be
        ''' written to the registry. Also readable by this class. Complex unless the colour
        ''' is completely opaque and is one of the primitive 16.</returns>
        ''' <remarks>for legibility, this function writes either hex digits OR names of colours</remarks>
        Public Shared Function ColourToString(ByVal value As Color) As String
            Try
                Dim converter As ColorConverter = DirectCast(TypeDescriptor.GetConverter(GetType(Color)), ColorConverter)
                Return converter.ConvertToInvariantString(value)
            Catch ex As NotSupportedException
                EH.Handler.Report(ex, value)
                EH.Handler.Ignore(ex)
                Return Nothing
            Catch ex As Exception
                EH.Handler.Report(ex, value)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, value)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Convert from the string form (prepared by ColourToString) into the binary form (a Color object).
        ''' </summary>
        ''' <param name="value">String representing a colour (of the same format output
        ''' by ColourToString)</param>
        ''' <returns>Colour if valid, otherwise Color.Empty</returns>
        Public Shared Function StringToColour(ByVal value As String) As Color
            If value Is Nothing OrElse value.Length = 0 Then
                Return Color.Empty
            Else
                Try
                    Dim converter As ColorConverter = DirectCast(TypeDescriptor.GetConverter(GetType(Color)), ColorConverter)
                    Dim retVal As Object = converter.ConvertFromInvariantString(value.ToString)
                    If TypeOf retVal Is Color Then
                        Return DirectCast(retVal, Color)
                    Else
                        Return Color.Empty
                    End If
                Catch ex As NotSupportedException
                    EH.Handler.Report(ex, value)
                    Return Color.Empty
                Catch ex As Exception
                    EH.Handler.Report(ex, value)
                    If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, value)
                    Return Color.Empty
                End Try
            End If
        End Function
    End Class
End Namespace
