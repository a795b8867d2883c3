Imports System.Reflection

''' <summary>
''' Title, version, copyright, description and location of this assembly, read from its attributes.
''' </summary>
Public Class AssemblyInfo
    Private ReadOnly m_asmAssembly As Assembly = GetType(AssemblyInfo).Assembly

    Public ReadOnly Property Title As String
        Get
            Return m_asmAssembly.GetCustomAttribute(Of AssemblyTitleAttribute)().Title
        End Get
    End Property

    Public ReadOnly Property Version As String
        Get
            Return m_asmAssembly.GetName().Version.ToString()
        End Get
    End Property

    Public ReadOnly Property Copyright As String
        Get
            Return m_asmAssembly.GetCustomAttribute(Of AssemblyCopyrightAttribute)().Copyright
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return m_asmAssembly.GetCustomAttribute(Of AssemblyDescriptionAttribute)().Description
        End Get
    End Property

    Public ReadOnly Property CodeBase As String
        Get
            Return m_asmAssembly.CodeBase
        End Get
    End Property
End Class
