' Stand-in for the outside licence provider (BaseRegLicense, RegLicense). It always refuses: it
' issues no licence, reads no key and no registry, and has no way around it.

Imports System.ComponentModel

Namespace Global.BaseRegLicense

    Public Enum enmRegHive
        CURRENT_USER
    End Enum

    Public Interface ILicensedObject
        ReadOnly Property RegKeyPath As String
        ReadOnly Property RegHive As enmRegHive
        ReadOnly Property ID As Guid
        ReadOnly Property Password As String
        ReadOnly Property IsShowRegForm As Boolean
        ReadOnly Property Product As String
        ReadOnly Property LicenseFilePath As String
        ReadOnly Property KeyFilePath As String
        ReadOnly Property LicenseGeneratorType As Type
        Function ShowValidatingForm(ByVal id As Guid) As frmValidate
        Sub SetupKey(ByVal generator As LicenseGenerator)
        Function IsLicenseValid() As Boolean
    End Interface

    Public Class BaseLicense
        Inherits System.ComponentModel.License

        Public LicensedTo As String = ""
        Public SerialNumber As String = ""
        Public Expire As Date = Date.MinValue

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return SerialNumber
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class

    ''' <summary>The licence provider: it gives no licence to any type.</summary>
    Public Class RegistryLicenseProvider
        Inherits LicenseProvider

        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
            If allowExceptions Then Throw New LicenseException(type, instance, "No licence is issued.")
            Return Nothing
        End Function
    End Class

    Public Class frmValidate
        Inherits Form
    End Class

    Public Class LicenseGenerator
    End Class

End Namespace

Namespace Global.RegLicense

    ''' <summary>The licence request window: it says that no licence can be issued here.</summary>
    Public Class ReqLicense
        Inherits BaseRegLicense.frmValidate

        Public Sub New(ByVal modal As Boolean, ByVal licensed As BaseRegLicense.ILicensedObject)
            Text = licensed.Product
            Dim message As New Label With {.Dock = DockStyle.Fill, .Text = "No licence can be issued."}
            Dim ok As New Button With {.Dock = DockStyle.Bottom, .Text = "OK", .DialogResult = DialogResult.OK}
            Controls.Add(message)
            Controls.Add(ok)
            AcceptButton = ok
        End Sub
    End Class

    Public Class LicenseGenerator
        Inherits BaseRegLicense.LicenseGenerator

        Public LicenseID As Guid
        Private keyContainer As String

        ''' <summary>Names the key container; the stand-in holds no keys.</summary>
        Public Sub SetKeyFromStore(ByVal container As String)
            keyContainer = container
        End Sub
    End Class

End Namespace
