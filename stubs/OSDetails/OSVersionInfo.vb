' Stand-in for the OS-details library: the name, edition and service pack of the running operating system.
Namespace OSDetails
    Public Class OSVersionInfo
        ''' <summary>"Windows 7", "Windows XP" and so on on Windows; elsewhere the platform's own name.</summary>
        Public Shared ReadOnly Property Name() As String
            Get
                Dim ObjOS As OperatingSystem = Environment.OSVersion
                If ObjOS.Platform <> PlatformID.Win32NT Then Return ObjOS.Platform.ToString()
                Select Case ObjOS.Version.Major * 10 + ObjOS.Version.Minor
                    Case 51, 52 : Return "Windows XP"
                    Case 60 : Return "Windows Vista"
                    Case 61 : Return "Windows 7"
                    Case 62 : Return "Windows 8"
                    Case 63 : Return "Windows 8.1"
                    Case Else : Return "Windows " & ObjOS.Version.Major
                End Select
            End Get
        End Property

        ''' <summary>"Embedded" for an embedded edition, else the registry's product name.</summary>
        Public Shared ReadOnly Property Edition() As String
            Get
                If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return ""
                Dim StrProduct As String = Convert.ToString(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductName", ""))
                Return If(StrProduct.Contains("Embedded"), "Embedded", StrProduct)
            End Get
        End Property

        Public Shared ReadOnly Property ServicePack() As String
            Get
                Return Environment.OSVersion.ServicePack
            End Get
        End Property
    End Class
End Namespace
