Option Strict On
Option Explicit On

Imports MdacFix.EH
Imports MdacFix.EH.Handler
Imports Microsoft.Win32
Imports System.Drawing
Imports System.ComponentModel

Namespace Configuration
    ''' <summary>
    ''' Utility class for interacting with the Windows System Registry.
    ''' </summary>
    Public NotInheritable Class RegistryUtility

        ''' <summary>Handles common exceptions, returns False if the exception should be re-thrown.</summary>
        Private Shared Function HandleCommonExceptions(ByVal ex As Exception, ByVal ParamArray parameters() As Object) As Boolean

            ' An exception matching none of these branches and not critical falls through to
            ' Return True. The caller then returns its failure value instead of throwing.
            If TypeOf ex Is ArgumentNullException Then
                ' Report any unexpected programming errors.
                Report(ex, parameters)
                ' Ignore exception.
                Ignore(ex)
            ElseIf TypeOf ex Is ArgumentException Then
                ' Report any unexpected programming errors.
                Report(ex, parameters)
                ' Ignore exception.
                Ignore(ex)
            ElseIf TypeOf ex Is UnauthorizedAccessException Then
                ' This is an environment error, we don't wish to hide it from the user or developer but it is not a fatal error.
                Report(ex, parameters)
                ' Ignore exception.
                Ignore(ex)
            ElseIf TypeOf ex Is ObjectDisposedException Then
                ' This is only going to happen if there is an EH.Handler bug, so Log it.
                Log(ex, parameters)
                ' Ignore exception.
                Ignore(ex)
            ElseIf TypeOf ex Is Security.SecurityException Then
                ' Security errors are reported but not passed to Ignore. They still count as
                ' handled, so the caller returns its failure value.
                Report(ex, parameters)
            ElseIf IsCritical(ex) Then
                ' At the minimum the user needs to know about this error and any parameters we use in this attempt.
                Report(ex, parameters)
                ' Critical errors are not handled by us and should be re-thrown.
                Return False
            End If

            ' The exception has been handled.
            Return True
        End Function

        ''' <summary>Get a string value from the local machine</summary>
        ''' <param name="name">The name of the key</param>
        ''' <param name="value">The name of the value</param>
        ''' <returns>The string value or Nothing if not found or an error occurred.</returns>
        ''' <remarks>Set value to Nothing to obtain the default value for the key</remarks>
        Public Overloads Shared Function GetStringFromLocalMachine(ByVal name As String, ByVal value As String) As String
            ' Passing Nothing as value reads the key's unnamed default value.
            Try
                ' Open the key from the machine ...
                Dim inKey As RegistryKey = Registry.LocalMachine.OpenSubKey(name)

                ' Key not found
                If inKey Is Nothing Then Return Nothing

                ' Attempt to get the value, return Nothing if it does not exist.
                Dim o As Object = inKey.GetValue(value, Nothing)
                ' The key is closed before the value is tested, so the handle is released whether
                ' or not the value exists.
                inKey.Close()

                ' Non-string values are converted with ToString, so a DWord of 1 comes back as
                ' "1".
                If o Is Nothing Then Return Nothing

                ' Return the value as a string.
                Return o.ToString
            Catch ex As Exception
                ' False means IsCritical matched. The error is wrapped with the key and value
                ' names and rethrown, so it never reaches the caller as Nothing.
                If HandleCommonExceptions(ex, name, value) = False Then
                    Throw New EH.AppException(ex, name, value)
                Else
                    ' Return failure.
                    Return Nothing
                End If
            End Try
        End Function

        ''' <summary>Determine whether a specified sub key exists</summary>
        ''' <param name="name">The name of the key</param>
        ''' <returns>True if the key exists, False otherwise</returns>
        Public Overloads Shared Function KeyExistsInLocalMachine(ByVal name As String) As Boolean

            ' reference to key instance
            Dim k As RegistryKey = Nothing

            Try

                ' open key
                k = Registry.LocalMachine.OpenSubKey(name)
                ' Only the opened handle is tested. The Finally block closes it on both return
                ' paths.
                If (k Is Nothing) Then
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception

                ' Nothing fills the value slot so the reported parameters keep the same shape as
                ' the other local machine calls.
                If HandleCommonExceptions(ex, name, Nothing) = False Then
                    Throw New EH.AppException(ex, name, Nothing)
                Else
                    ' A key that cannot be opened because of a handled error, such as denied
                    ' access, reads the same as a missing key.
                    Return False
                End If

            Finally

                If (Not k Is Nothing) Then
                    k.Close()
                End If

            End Try

        End Function

        ''' <summary>Change a value in a key from the local machine</summary>
        ''' <param name="name">The name of the key</param>
        ''' <param name="valueName">The name of the value</param>
        ''' <param name="value">The new value</param>
        ''' <returns>True if successful, False otherwise</returns>
        ''' <remarks>
        ''' This is not the primary means by which settings should be saved, this method
        ''' is used to write to the local machine regkey.
        ''' </remarks>
        Public Overloads Shared Function SetInLocalMachine(ByVal name As String, ByVal valueName As String, ByVal value As Integer) As Boolean
            ' Opening for write under LocalMachine usually needs elevated rights. A denial is
            ' routed to HandleCommonExceptions and gives False.
            Try
                ' open key (locked for writing)
                Dim outKey As RegistryKey = Registry.LocalMachine.OpenSubKey(name, True)
                ' A missing key is not created here. Only existing keys can be changed.
                If (outKey Is Nothing) Then
                    Return False
                End If

                ' change value (as a DWord)
                outKey.SetValue(valueName, value, RegistryValueKind.DWord)

                ' close
                outKey.Close()

                Return True
            Catch ex As Exception
                If HandleCommonExceptions(ex, name, valueName, value) = False Then
                    Throw New EH.AppException(ex, name, valueName, value)
                Else
                    Return False
                End If
            End Try
        End Function

        ''' <summary>Get the default value for the specified key from the local machine</summary>
        ''' <remarks>Use GetStringFromLocalMachine(key, Nothing) instead.</remarks>
        Public Shared Function GetDefaultValueFromLocalMachine(ByVal name As String) As String
            ' Same as GetStringFromLocalMachine(name, Nothing).
            Return GetStringFromLocalMachine(name, Nothing)
        End Function

        ''' <summary>Retrieve a setting from the current user's registry.</summary>
        ''' <param name="defaultValue">The value to return when the value does not exist in the section.</param>
        ''' <returns>The registry value if present, otherwise the defaultValue; Nothing if the section does not exist.</returns>
        Public Shared Function GetSetting(ByVal section As String, ByVal name As String, ByVal defaultValue As Object) As Object

            Try

                Dim outKey As RegistryKey = Registry.CurrentUser.OpenSubKey(section)
                ' A missing section returns Nothing, not defaultValue.
                If (outKey Is Nothing) Then
                    Return Nothing
                End If

                ' defaultValue is returned only when the section exists but the value does not.
                Dim value As Object = outKey.GetValue(name, defaultValue)
                outKey.Close()

                Return value

            Catch ex As Exception

                If HandleCommonExceptions(ex, section, name, defaultValue) = False Then
                    Throw New EH.AppException(ex, section, name, defaultValue)
                Else
                    Return Nothing
                End If

            End Try

        End Function

        ''' <summary>Save a setting to the current user's registry.</summary>
        ''' <returns>True when the value has been successfully stored.</returns>
        ''' <remarks>Passing Nothing for the value will remove the setting.</remarks>
        Public Shared Function SaveSetting(ByVal section As String, ByVal name As String, ByVal value As Object) As Boolean
            Dim k As RegistryKey = Nothing
            Try

                ' Try and open existing key, otherwise create a new key.
                k = Registry.CurrentUser.OpenSubKey(section, True)
                ' CreateSubKey builds any missing parent keys and returns the key opened for
                ' writing.
                If (k Is Nothing) Then
                    k = Registry.CurrentUser.CreateSubKey(section)
                End If

                ' If we have a reference to a registry key then set the value of the key ... 
                ' failure to open or create the key should never happen, but just in case ...
                If (Not k Is Nothing) Then
                    ' DeleteValue with False does not throw when the value is already absent, so
                    ' removing a missing setting still returns True.
                    If value Is Nothing Then
                        ' Delete this value if Nothing.
                        k.DeleteValue(name, False)
                    Else
                        ' Grab the object and set its value.
                        k.SetValue(name, value)
                    End If
                    ' SetValue without a kind picks it from the type. An Integer is stored as a
                    ' DWord and a String as REG_SZ, so convert colours with ColourToString first.
                End If

                ' return success
                Return True

            Catch ex As Exception
                If HandleCommonExceptions(ex, section, name, value) = False Then
                    Throw New EH.AppException(ex, section, name, value)
                Else
                    Return False
                End If
            Finally
                If (Not k Is Nothing) Then
                    k.Close()
                End If
            End Try
        End Function

        ''' <summary>Delete a key</summary>
        ''' <param name="section">The section of the key</param>
        ''' <param name="name">The name of the key to remove</param>
        ''' <returns>True if successful, False otherwise</returns>
        ''' <remarks>Removing a key removes all of it's sub keys and values.</remarks>
        Public Shared Function Delete(ByVal section As String, ByVal name As String) As Boolean
            Dim k As RegistryKey = Nothing
            Try

                'open key
                k = Registry.CurrentUser.OpenSubKey(section, True)
                If (Not (k Is Nothing)) Then

                    'check if exists
                    Dim key As RegistryKey = k.OpenSubKey(name)
                    ' The probe handle is closed before DeleteSubKeyTree so this code holds no
                    ' open handle on the key being removed.
                    If (Not (key Is Nothing)) Then

                        'delete
                        key.Close()
                        ' All nested keys and values under name are removed as well.
                        k.DeleteSubKeyTree(name)

                    End If

                    'close
                    k.Close()

                End If

                ' True also covers a section or sub key that did not exist, since nothing was left
                ' to delete.
                Return True

            Catch ex As Exception

                If HandleCommonExceptions(ex, section, name) = False Then
                    Throw New EH.AppException(ex, section, name)
                Else
                    Return False
                End If

            Finally

                If (Not k Is Nothing) Then
                    k.Close()
                End If

            End Try

        End Function

        ''' <summary>Delete the specified value</summary>
        ''' <param name="section">The section of the key</param>
        ''' <param name="name">The name of the value</param>
        ''' <returns>True if the key was opened, False otherwise</returns>
        Public Shared Function DeleteValue(ByVal section As String, ByVal name As String) As Boolean
            'open key
            Try

                Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(section, True)
                If (Not (k Is Nothing)) Then

                    ' A missing value is not an error here. True means only that the section
                    ' opened, not that a value was removed.
                    k.DeleteValue(name, False)
                    k.Close()

                    Return True

                Else

                    Return False

                End If

            Catch ex As Exception

                If HandleCommonExceptions(ex, section, name) = False Then
                    Throw New EH.AppException(ex, section, name)
                Else
                    Return False
                End If

            End Try

        End Function

        ''' <summary>Get all the value names in the specified section of the current user's registry.</summary>
        Public Shared Function GetValueNames(ByVal section As String) As String()
            Try

                ' Opened read-only, so reading names needs no write access.
                Dim k As RegistryKey = Registry.CurrentUser.OpenSubKey(section, False)
                ' Nothing means the section is missing. A section with no values returns an empty
                ' array instead.
                If (k Is Nothing) Then Return Nothing

                'get values 
                Dim value As String() = k.GetValueNames
                k.Close()

                Return value

            Catch ex As Exception

                If HandleCommonExceptions(ex, section) = False Then
                    Throw New EH.AppException(ex, section)
                Else
                    Return Nothing
                End If

            End Try

        End Function

        ''' <summary>Convert a colour type to a string.</summary>
        ''' <remarks>
        ''' The purpose of this method is to convert a .Net colour to a string object.
        ''' The value will be saved as a REG_SZ (ie a string) by the Registry class.
        ''' </remarks>
        Public Shared Function ColourToString(ByVal value As Color) As String

            Try
                ' The invariant form keeps the stored text independent of the user's culture, so
                ' StringToColour can read it back. For example, Color.Red becomes "Red".
                Return CType(TypeDescriptor.GetConverter(GetType(Color)), ColorConverter).ConvertToInvariantString(value)

            Catch ex As NotSupportedException
                ' report any unexpected programming errors.
                Report(ex, value)
                ' ignore exception.
                Ignore(ex)
                ' return nothing.
                Return Nothing

            Catch ex As Exception
                ' report any unexpected programming errors.
                Report(ex, value)
                ' if exception cannot be ignored, re-throw.
                If IsCritical(ex) Then
                    ' Critical errors are rethrown with the colour attached. All others give
                    ' Nothing.
                    Throw New EH.AppException(ex, value)
                End If
                ' return nothing.
                Return Nothing

            End Try

        End Function

        ''' <summary>Convert a string to a colour type.</summary>
        ''' <remarks>
        ''' The purpose of this method is to convert a string to a .Net colour type object.
        ''' </remarks>
        Public Shared Function StringToColour(ByVal value As String) As Color

            ' Null or empty text, such as a missing setting from GetSetting, maps to Color.Empty
            ' without calling the converter.
            If (value Is Nothing) OrElse (value.Length = 0) Then
                Return Color.Empty
            End If

            Try
                ' Must use the invariant parse to match ColourToString, otherwise stored colours
                ' would not round-trip across cultures.
                Dim result As [Object] = CType(TypeDescriptor.GetConverter(GetType(Color)), ColorConverter).ConvertFromInvariantString(value.ToString)

                ' The converter's result is typed as Object, so anything that is not a Color falls
                ' through to Color.Empty.
                If (TypeOf (result) Is Color) Then
                    Return CType(result, Color)
                End If

                Return Color.Empty

            Catch ex As NotSupportedException
                ' report any unexpected programming errors.
                Report(ex, value)
                ' return an empty colour.
                Return Color.Empty

            Catch ex As Exception
                ' report any unexpected programming errors.
                Report(ex, value)
                ' if exception cannot be ignored, re-throw.
                If IsCritical(ex) Then
                    ' Text the converter rejects ends here and gives Color.Empty unless IsCritical
                    ' matches.
                    Throw New EH.AppException(ex, value)
                End If
                ' return an empty colour.
                Return Color.Empty

            End Try

        End Function


        ''' <remarks>All methods should be Shared methods, there should never be an instance of this class.</remarks>
        Private Sub New()
        End Sub

    End Class

End Namespace
