''' <summary>
''' Holds assembly information, read once into shared fields when the class is first used and
''' exposed as read-only properties. The company name has "GmbH" removed and is trimmed; IconFactory
''' uses it with ProductName as folder names in its temp and program-data paths. ProductName and
''' Produktname return the same value. Version is the assembly version in its ToString form, for
''' example 1.2.0.0.
''' </summary>
Friend Class App
    Private Shared _CompanyName As String = My.Application.Info.CompanyName.Replace("GmbH", String.Empty).Trim()
    Private Shared _ProductName As String = My.Application.Info.ProductName
    Private Shared _Title As String = My.Application.Info.Title
    Private Shared _Description As String = My.Application.Info.Description
    Private Shared _Version As String = My.Application.Info.Version.ToString
    Private Shared _Copyright As String = My.Application.Info.Copyright
    Private Shared _Produktname As String = My.Application.Info.ProductName
    Private Shared _Trademark As String = My.Application.Info.Trademark

    Public Shared ReadOnly Property CompanyName As String
        Get
            Return _CompanyName
        End Get
    End Property

    Public Shared ReadOnly Property ProductName As String
        Get
            Return _ProductName
        End Get
    End Property

    Public Shared ReadOnly Property Title As String
        Get
            Return _Title
        End Get
    End Property

    Public Shared ReadOnly Property Description As String
        Get
            Return _Description
        End Get
    End Property

    Public Shared ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    Public Shared ReadOnly Property Copyright As String
        Get
            Return _Copyright
        End Get
    End Property

    Public Shared ReadOnly Property Produktname As String
        Get
            Return _Produktname
        End Get
    End Property

    Public Shared ReadOnly Property Trademark As String
        Get
            Return _Trademark
        End Get
    End Property
End Class
