' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is
' not to be had here: only the members that src/modInit15.vb calls.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>A string that always holds exactly MaxChars characters, padded with spaces or cut.</summary>
    Public Class FixedLengthString
        Private ReadOnly m_MaxChars As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_MaxChars = MaxChars
            Value = ""
        End Sub

        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal NewValue As String)
                m_Value = Left(NewValue & Space(m_MaxChars), m_MaxChars)
            End Set
        End Property
    End Class

    Public Module Support
        ''' <summary>The text the list box shows for the item at Index.</summary>
        Public Function GetItemString(ByVal LB As System.Windows.Forms.ListBox, ByVal Index As Integer) As String
            Return LB.GetItemText(LB.Items(Index))
        End Function
    End Module

End Namespace
