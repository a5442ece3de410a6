' Stands in for the outside assembly pRoMiSeProgramProperty (program settings read from ProgramPropertyValue).

Namespace pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction

        ''' <summary>One row of ProgramPropertyValue.</summary>
        Public Class ProgramProperty_Data
            Public ProgramTypeID As Integer
            Public PropertyID As Integer
            Public KeyID As Integer
            Public PropertyValue As Integer
            Public PropertyTextValue As String
        End Class

        ''' <summary>PropertyValue of the first setting with that PropertyID in the list, else defaultValue.</summary>
        Public Shared Function GetProgramPropertyValue(ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As Integer) As Integer
            Dim prop As ProgramProperty_Data = FindProperty(programPropertyList, propertyID)
            If prop Is Nothing Then Return defaultValue
            Return prop.PropertyValue
        End Function

        ''' <summary>PropertyTextValue of the first setting with that PropertyID in the list, else defaultValue.</summary>
        Public Shared Function GetProgramPropertyTextValue(ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As String) As String
            Dim prop As ProgramProperty_Data = FindProperty(programPropertyList, propertyID)
            If prop Is Nothing OrElse prop.PropertyTextValue Is Nothing Then Return defaultValue
            Return prop.PropertyTextValue
        End Function

        Private Shared Function FindProperty(ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer) As ProgramProperty_Data
            If programPropertyList Is Nothing Then Return Nothing
            Return programPropertyList.Find(Function(p) p.PropertyID = propertyID)
        End Function
    End Class

End Namespace
