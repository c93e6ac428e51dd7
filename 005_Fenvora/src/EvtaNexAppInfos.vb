Imports System.Reflection

''' <summary>
''' Title, version, comments and folder of an assembly, for log and message headers.
''' </summary>
Public Class EvtaNexAppInfos

    Private m_Assembly As [Assembly]

    Public Sub New(ByVal AppAssembly As [Assembly])
        m_Assembly = AppAssembly
    End Sub

    ''' <summary>
    ''' The assembly title, or its name when it has no title.
    ''' </summary>
    Public Function GetTitle() As String
        Dim attr As AssemblyTitleAttribute = CType(Attribute.GetCustomAttribute(m_Assembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
        If attr IsNot Nothing AndAlso attr.Title.Length > 0 Then Return attr.Title
        Return m_Assembly.GetName().Name
    End Function

    ''' <summary>
    ''' The assembly version as major.minor.build, with the revision appended when WithRevision is
    ''' True.
    ''' </summary>
    Public Function getVersion(ByVal WithRevision As Boolean) As String
        Dim ver As Version = m_Assembly.GetName().Version
        If WithRevision Then Return ver.ToString(4)
        Return ver.ToString(3)
    End Function

    ''' <summary>
    ''' The assembly description (the comments of its file version), or an empty string.
    ''' </summary>
    Public Function GetComments() As String
        Dim attr As AssemblyDescriptionAttribute = CType(Attribute.GetCustomAttribute(m_Assembly, GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)
        If attr Is Nothing Then Return String.Empty
        Return attr.Description
    End Function

    ''' <summary>
    ''' The folder holding the assembly, without a closing separator (callers add one with
    ''' CheckSlash).
    ''' </summary>
    Public Function GetPath() As String
        Return IO.Path.GetDirectoryName(m_Assembly.Location)
    End Function

End Class
