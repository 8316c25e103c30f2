' Holds an id string and a name string as a value type, set by the constructor and read back
' through two accessor functions.
Imports PNMLUtilities

Namespace PNML

    Public Structure PNMLObjectIdName

        ''' <summary>
        ''' An instance made with the default parameterless constructor leaves both fields Nothing.
        ''' </summary>
        Private _id As String
        Private _name As String

        Public Function Id() As String

            Return _id

        End Function

        Public Function Name() As String

            Return _name

        End Function

        Public Sub New(ByVal id As String, ByVal name As String)

            _id = id
            _name = name

        End Sub

    End Structure


End Namespace
