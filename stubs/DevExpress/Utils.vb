' Stands in for the grid control library's DevExpress.Utils namespace: text alignment, format and
' word-wrap kinds, and the appearance (colours, font, text options) of a part of a grid view.
Namespace Utils

    ''' <summary>Where text sits across a cell.</summary>
    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    ''' <summary>How a cell's display format is read.</summary>
    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    ''' <summary>Whether a cell's text wraps.</summary>
    Public Enum WordWrap
        [Default]
        Wrap
        NoWrap
    End Enum

    ''' <summary>Which of an appearance's values are used instead of the grid's own.</summary>
    Public Class AppearanceOptions
        Public Property UseFont As Boolean
        Public Property UseBackColor As Boolean
        Public Property UseForeColor As Boolean
    End Class

    ''' <summary>Alignment and wrapping of text.</summary>
    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property WordWrap As WordWrap
    End Class

    ''' <summary>The look of a part of a view: colours, font and text options.</summary>
    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions()
        Public ReadOnly Property TextOptions As New TextOptions()
    End Class

End Namespace
