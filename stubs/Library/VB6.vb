' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which is not
' to be had here: only the members the program calls. Format hands on to Microsoft.VisualBasic.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        ' Twips are 1/1440 inch; the screen is taken at 96 pixels an inch.
        Private Const TwipsPerPixel As Single = 15

        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function

        Public Function GetItemString(ByVal LB As ListBox, ByVal Index As Integer) As String
            Return LB.GetItemText(LB.Items(Index))
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X / TwipsPerPixel
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / TwipsPerPixel
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * TwipsPerPixel
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * TwipsPerPixel
        End Function
    End Module

    ''' <summary>A string that always holds exactly the given number of characters.</summary>
    Public Class FixedLengthString
        Private ReadOnly m_Length As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_Length = MaxChars
            Value = ""
        End Sub

        Public Property Value As String
            Get
                Return m_Value
            End Get
            Set(ByVal s As String)
                m_Value = Left(s & Space(m_Length), m_Length)
            End Set
        End Property
    End Class

End Namespace
