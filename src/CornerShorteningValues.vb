''' <summary>
''' Shortening Values for Corner beams
''' </summary>
Public Class CornerShorteningValues


#Region "Fields"
  ''' <summary>
  '''  ShorteningValue
  '''  </summary>
  Private m_dShorteningValuePrevious As Double
  ''' <summary>
  ''' ShorteningValueNext
  ''' </summary>
  Private m_dShorteningValueNext As Double
#End Region


#Region "Constructors"
  ''' <summary>
  ''' Constructor
  ''' </summary>
  Sub New(Length1 As Double, Length2 As Double)
    ' Length1 becomes the previous shortening and Length2 the next; LegName reads them in that
    ' order.
    m_dShorteningValuePrevious = Length1
    m_dShorteningValueNext = Length2
  End Sub
#End Region

#Region "Properties"

  ''' <summary>
  ''' Both setters change LegName, which is worked out on each read rather than stored.
  ''' </summary>
  Public Property ShorteningValuePrevious As Double
    Get
      Return m_dShorteningValuePrevious
    End Get
    Set(value As Double)
      m_dShorteningValuePrevious = value
    End Set
  End Property

  Public Property ShorteningValueNext As Double
    Get
      Return m_dShorteningValueNext
    End Get
    Set(value As Double)
      m_dShorteningValueNext = value
    End Set
  End Property

  Public ReadOnly Property LegName As String
    Get
      ' Convert.ToInt32 rounds each value to the nearest whole number, halves to even: previous
      ' 40.6 and next 25 give "41x25", while 40.5 gives 40.
      Return "" & Convert.ToInt32(m_dShorteningValuePrevious).ToString() & "x" & Convert.ToInt32(m_dShorteningValueNext).ToString()
    End Get
  End Property

#End Region

End Class
