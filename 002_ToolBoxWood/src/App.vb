''' <summary>
''' Exposes the application's assembly information as shared read-only strings, each read once when
''' the class is first used. CompanyName drops the substring "GmbH" and trims the rest, and
''' Produktname returns the same value as ProductName.
''' </summary>
Friend Class App
    Public Shared ReadOnly Property CompanyName As String = My.Application.Info.CompanyName.Replace("GmbH", String.Empty).Trim()
    Public Shared ReadOnly Property ProductName As String = My.Application.Info.ProductName
    Public Shared ReadOnly Property Title As String = My.Application.Info.Title
    Public Shared ReadOnly Property Description As String = My.Application.Info.Description
    Public Shared ReadOnly Property Version As String = My.Application.Info.Version.ToString
    Public Shared ReadOnly Property Copyright As String = My.Application.Info.Copyright
    Public Shared ReadOnly Property Produktname As String = My.Application.Info.ProductName
    Public Shared ReadOnly Property Trademark As String = My.Application.Info.Trademark

    Public Sub New()

    End Sub
End Class
