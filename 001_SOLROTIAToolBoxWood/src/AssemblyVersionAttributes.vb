''' <summary>
''' Versionsteile der Assembly, wie sie AssemblyInfo.vb setzt. Sie halten nur ihren Wert.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class AssemblyMajorVersionAttribute
    Inherits Attribute
    ''' <summary>
    ''' Set only by the constructor, from the argument written where the attribute is applied, and
    ''' read-only after that.
    ''' </summary>
    Public ReadOnly Property Value As Integer
    Public Sub New(value As Integer)
        Me.Value = value
    End Sub
End Class

''' <summary>
''' AllowMultiple keeps its default of False, so each of these four attributes can be applied at
''' most once per assembly.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class AssemblyMinorVersionAttribute
    Inherits Attribute
    Public ReadOnly Property Value As Integer
    Public Sub New(value As Integer)
        Me.Value = value
    End Sub
End Class

<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class AssemblyBuildNumberAttribute
    Inherits Attribute
    Public ReadOnly Property Value As Integer
    Public Sub New(value As Integer)
        Me.Value = value
    End Sub
End Class

''' <summary>
''' Of the four version parts, only the revision is a String rather than an Integer.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class AssemblyRevisionNumberAttribute
    Inherits Attribute
    Public ReadOnly Property Value As String
    Public Sub New(value As String)
        Me.Value = value
    End Sub
End Class
