' Stand-in for the host's common library (EarthSoft.Common): logging, message box, user settings,
' encryption, string helpers, working folder, help and resources.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms

Namespace Common

    Public Class log4net
        Public Shared Function GetLogger(type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    ''' <summary>Stands in for the host's message box: writes the text to standard error and never blocks.</summary>
    Public Class Message
        Public Shared ReadOnly Property Shown As New List(Of String)

        Public Shared Sub Show(text As String)
            Shown.Add(text)
            Console.Error.WriteLine(text)
        End Sub

        Public Shared Sub Show(ex As Exception)
            Show(ex.Message)
        End Sub
    End Class

    ''' <summary>The current user's settings, kept in a per-user file.</summary>
    Public Class CurrentUser
        Private ReadOnly values As New Dictionary(Of String, String)

        Public Shared ReadOnly Property SettingsFile As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "OBBELIA", "user.settings")
            End Get
        End Property

        Public Shared Function GetCurrentUser() As CurrentUser
            Dim user As New CurrentUser
            If File.Exists(SettingsFile) Then
                For Each line As String In File.ReadAllLines(SettingsFile)
                    Dim i As Integer = line.IndexOf("="c)
                    If i > 0 Then user.values(line.Substring(0, i)) = line.Substring(i + 1)
                Next
            End If
            Return user
        End Function

        Public Function GetValue(key As String, defaultValue As String) As String
            Return If(values.ContainsKey(key), values(key), defaultValue)
        End Function

        Public Sub SetValue(key As String, value As String)
            values(key) = value
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
            Dim lines As New List(Of String)
            For Each pair In values
                lines.Add(pair.Key & "=" & pair.Value)
            Next
            File.WriteAllLines(SettingsFile, lines)
        End Sub
    End Class

    ''' <summary>Reversible encryption of saved passwords, for the current user (DPAPI under Mono keeps the key in the user's profile).</summary>
    Public Class Encryption
        Public Shared Function EncryptStringBase64(text As String) As String
            Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(text), Nothing, DataProtectionScope.CurrentUser))
        End Function

        Public Shared Function DecryptStringBase64(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(text), Nothing, DataProtectionScope.CurrentUser))
        End Function
    End Class

    Public Class Settings
        Public Shared Function GetLocalWorkingFolder() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Function
    End Class

    Public Class Help
        Public Shared Sub HelpRequested(sender As Object, e As HelpEventArgs)
            Message.Show(String.Format("Help: {0}", CType(sender, Control).Text))
            e.Handled = True
        End Sub
    End Class

    Public Class Resources
        Public Shared Function GetResourceManager(name As String) As Global.System.Resources.ResourceManager
            Return New Global.System.Resources.ResourceManager(GetType(Resources))
        End Function

        Public Shared ReadOnly Property CurrentCulture As CultureInfo
            Get
                Return CultureInfo.CurrentUICulture
            End Get
        End Property
    End Class

End Namespace

Namespace Common.Utilities

    Public Class [String]
        ''' <summary>A salted SHA-256 hash of the password, as Base64.</summary>
        Public Shared Function HashPasswordSalt(password As System.String) As System.String
            Using sha As SHA256 = SHA256.Create
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes("EDP:" & password)))
            End Using
        End Function

        Public Shared Function ToUpper(value As Object) As System.String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return System.String.Empty
            Return value.ToString.ToUpper
        End Function
    End Class

End Namespace
