' Stand-in for the host's loaded format definition.

Namespace EarthSoft.EDP

    ''' <summary>
    ''' A format loaded from its .xsd: one table per section, named as the section, its columns in
    ''' the format's order.
    ''' </summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        ''' <summary>
        ''' The format's schema, compiled, with its xs:include files read from beside it.
        ''' </summary>
        Public ReadOnly Property Schema As XmlSchema

        Public ReadOnly Property Package As EddPackage

        Public Sub New(formatPath As String, package As EddPackage)
            Me.Package = package
            Dim schemas As New XmlSchemaSet With {.XmlResolver = New XmlUrlResolver}
            Schema = schemas.Add(Nothing, Path.GetFullPath(formatPath))
            schemas.Compile()
            ReadXmlSchema(formatPath)
        End Sub

    End Class

End Namespace
