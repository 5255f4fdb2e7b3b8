Imports System.IO
Imports System.Xml.Linq

Namespace Classes
''' <summary>
''' Reads an update source's ProductDefinition.xml, and describes the files of an install folder the
''' same way. The root element holds UpdateFileElement and PreRequisiteElement elements, each with a
''' child element a property, named as the property; a PreRequisiteElement's RegistryKeys holds
''' RegistryKeyElement elements. An enum is written by its member name or its number.
''' </summary>
Public Class ProductDefinition

    Public Shared Function GetServerDefinition(definitionPath As String) As List(Of UpdateFileElement)
        Return XDocument.Load(definitionPath).Root.Elements(NameOf(UpdateFileElement)).Select(Function(x) _ReadElement(Of UpdateFileElement)(x)).ToList
    End Function

    Public Shared Function GetPrerequisites(definitionPath As String) As List(Of PreRequisiteElement)
        Return XDocument.Load(definitionPath).Root.Elements(NameOf(PreRequisiteElement)).Select(Function(x) _ReadElement(Of PreRequisiteElement)(x)).ToList
    End Function

    ''' <summary>
    ''' The files at the top of the install folder. Location stays empty, as the definition leaves
    ''' it for such a file, and Size is the length in bytes.
    ''' </summary>
    Public Shared Function GetCurrent(installFolder As String) As List(Of UpdateFileElement)
        Return New DirectoryInfo(installFolder).GetFiles.Select(Function(x) New UpdateFileElement(x.Name, Nothing, String.Empty, FileVersionInfo.GetVersionInfo(x.FullName).FileVersion, x.Length.ToString)).ToList
    End Function

    Private Shared Function _ReadElement(Of T As New)(element As XElement) As T
        Dim result As New T
        For Each child As XElement In element.Elements
            Dim prop = GetType(T).GetProperty(child.Name.LocalName)
            If prop.PropertyType.IsEnum Then
                prop.SetValue(result, [Enum].Parse(prop.PropertyType, child.Value))
            ElseIf prop.PropertyType Is GetType(String) Then
                prop.SetValue(result, child.Value)
            Else
                prop.SetValue(result, child.Elements(NameOf(RegistryKeyElement)).Select(Function(x) _ReadElement(Of RegistryKeyElement)(x)).ToList)
            End If
        Next
        Return result
    End Function

End Class
End Namespace
