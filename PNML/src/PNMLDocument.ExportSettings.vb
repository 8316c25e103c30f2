Imports PNML.Collections
Imports System.IO
Imports System.Drawing
Imports PNMLUtilities

Namespace PNML
    Partial Class PNMLDocument
        ''' <summary>
        ''' default the schema is the empty string
        ''' </summary>
        ''' <remarks></remarks>
        Private _sqlSchema As String = ""

        ''' <summary>
        ''' schema to use for SQL
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SqlSchema() As String
            Get
                Return _sqlSchema
            End Get
            Set(ByVal value As String)
                _sqlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' default the prelude is the empty string
        ''' </summary>
        ''' <remarks></remarks>
        Private _mcrl2Prelude As String = ""

        ''' <summary>
        ''' prelude to use for MCRL2
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Mcrl2Prelude() As String
            Get
                Return _mcrl2Prelude
            End Get
            Set(ByVal value As String)
                _mcrl2Prelude = value
            End Set
        End Property
    End Class
End Namespace
