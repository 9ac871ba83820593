' Builds outgoing xAP text and parses incoming xAP text into header fields and named sections of
' name/value pairs. Outgoing text goes through Init, AddHeader, AddSection and AddItem calls, each
' writing one piece into the FastString buffer fs, and then ToXap, which returns the buffer with a
' final closing brace. Incoming text goes through FromXap, which fills the header fields and the
' section stores. Callers then read it through GetItem, MsgSection and the indexed msgCollection.
' The Compare functions match a filter against the class, source or target, with wildcard
' segments.
Imports System.Runtime.InteropServices

<ProgId("XapMessage_NET.XapMessage")> Public Class XapMessage

  ' Data Members
  Private fs As New FastString
  Private sMsgClass As String
  Private sMsgTarget As String
  Private sMsgSource As String
  Private sMsgUID As String
  ''' <summary>
  ''' One dictionary per received section, indexed by the section's position in the message; keys
  ''' are item names stored lower-cased, and lookups ignore case.
  ''' </summary>
  Private SectionCollection() As Dictionary(Of String, String)
  ''' <summary>
  ''' Maps a section name (lower-cased) to its index in SectionCollection, with the index held as a
  ''' string; lookups ignore case.
  ''' </summary>
  Private SectionNameDictionary As Dictionary(Of String, String)

  ''' <summary>
  ''' True while the outgoing buffer has an open section brace, so the next AddSection knows to
  ''' close it first.
  ''' </summary>
  Private bSectionAdded As Boolean
  Private bReceivedMessage As Boolean

  ''' <summary>
  ''' Every header field starts as "Unknown", so a message that FromXap rejects still answers with
  ''' that value.
  ''' </summary>
  Private Sub Class_Initialize_Renamed()
    Try
      SectionNameDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
      sMsgTarget = "Unknown"
      sMsgSource = "Unknown"
      sMsgUID = "Unknown"
      sMsgClass = "Unknown"
      bReceivedMessage = False
    Catch ex As Exception
      hsWritelogFile("Message ClassInitialize", ex.Message)
    End Try
  End Sub

  Public Sub New()
    MyBase.New()
    Class_Initialize_Renamed()
  End Sub

  Private Sub Class_Terminate_Renamed()
    Try
      fs = Nothing
      If bReceivedMessage Then
        SectionNameDictionary = Nothing
        For iLooper As Short = 0 To UBound(SectionCollection)
          SectionCollection(iLooper) = Nothing
        Next iLooper
      End If
    Catch ex As Exception

      hsWritelogFile("Message ClassTerminate", ex.Message)

    End Try
  End Sub

  ''' <summary>
  ''' Writes sHead1, which ends in "uid=", so the UID lands on the same line; the class, source and
  ''' optional target lines follow, then the header's closing brace. It clears bSectionAdded, so the
  ''' first AddSection opens without a stray "}".
  ''' </summary>
  Public Function AddHeader() As Short
    Try
      With fs
        .Add(sHead1)
        .Add(sMsgUID)
        .Add(Chr(10))
        .Add("class=")
        .Add(sMsgClass)
        .Add(Chr(10))
        .Add("source=")
        .Add(sMsgSource)
        .Add(Chr(10))
        ' The target defaults to "Unknown", so the line is only left out when MsgTarget has been
        ' set to an empty string.
        If sMsgTarget <> "" Then
          .Add("target=")
          .Add(sMsgTarget)
          .Add(Chr(10))
        End If
        .Add("}")
        .Add(Chr(10))
        bSectionAdded = False
      End With
    Catch ex As Exception

      hsWritelogFile("Message AddHeader", ex.Message)

    End Try
  End Function

  Public Function AddItem(ByRef sSection As String, ByRef sItem As String, ByRef sValue As String) As Short
    With fs
      .Add(sItem)
      .Add("=")
      .Add(sValue)
      .Add(Chr(10))
    End With
  End Function

  ''' <summary>
  ''' Closes the previous section, then writes the name and an opening brace; ToXap closes the last
  ''' one.
  ''' </summary>
  Public Function AddSection(ByRef sSection As String) As Short
    With fs
      If bSectionAdded Then
        .Add("}")
        .Add(Chr(10))
      End If
      .Add(sSection)
      .Add(Chr(10))
      .Add("{")
      .Add(Chr(10))
      bSectionAdded = True
    End With
  End Function

  ''' <summary>
  ''' Ignores any ":subaddress", lower-cases both addresses and compares their dot-separated
  ''' segments. "*" matches any one segment, and "&gt;" in either address matches everything from
  ''' there on. With unequal segment counts the result is False unless a "&gt;" is reached.
  ''' Examples: "a.*.c" and "A.b.c" give True; "a.&gt;" and "a.b.c" give True at segment 1; "a.b"
  ''' and "a.b.c" give False. Empty input, or an exception (logged), gives False.
  ''' </summary>
  Public Function CompareAddress(ByRef sItem1 As String, ByRef sItem2 As String) As Boolean
    Try
      If (sItem1 <> "") And (sItem2 <> "") Then
        Dim ParseAddress() As String
        Dim raw() As String
        Dim bExact As Boolean
        Dim ubI1 As Short
        Dim iLooper As Short
        ParseAddress = Split(sItem1, ":")
        raw = Split(LCase(ParseAddress(0)), ".")
        ParseAddress = Split(sItem2, ":")
        Dim raw2() As String = Split(LCase(ParseAddress(0)), ".")
        ubI1 = UBound(raw)
        If UBound(raw2) < ubI1 Then
          ubI1 = UBound(raw2)
          bExact = False
        Else
          bExact = (UBound(raw2) = ubI1)
        End If
        For iLooper = 0 To ubI1
          If (raw(iLooper) = ">") Or (raw2(iLooper) = ">") Then
            Return True
          End If
          If (raw(iLooper) <> "*") And (raw2(iLooper) <> "*") And (raw(iLooper) <> raw2(iLooper)) Then
            Return False
          End If
        Next iLooper
        Return bExact
      Else
        Return False
      End If
    Catch ex As Exception
      hsWritelogFile("Message CompareAddress", ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Whole-string comparison that ignores case; unlike the address checks, no wildcards apply.
  ''' </summary>
  Public Function CompareClass(ByRef sClass As String) As Boolean
    Return (LCase(sClass) = LCase(Me.sMsgClass))
  End Function

  Public Function CompareSource(ByRef sSource As String) As Boolean
    Return CompareAddress(sSource, Me.sMsgSource)
  End Function

  Public Function CompareTarget(ByRef sTarget As String) As Boolean
    Return CompareAddress(sTarget, Me.sMsgTarget)

  End Function

  Public Function FromXap(ByRef sRawMessage As String) As Short
    Try
      If sRawMessage = "" Then Exit Function
      Dim SplitMessage() As String = Split(sRawMessage, vbLf)
      ' Text whose first line lacks "xap-header" (case ignored) leaves the object unchanged.
      If InStr(1, SplitMessage(0), "xap-header", CompareMethod.Text) = 0 Then
        Exit Function
      End If
      Dim iLooper As Short
      Dim iSectionNumber As Short
      iSectionNumber = -1
      For iLooper = 2 To UBound(SplitMessage)
        ' The closing brace of the last section has no name after it and opens no section.
        If SplitMessage(iLooper) = "}" AndAlso iLooper < UBound(SplitMessage) AndAlso SplitMessage(iLooper + 1) <> "" Then
          ' The line after "}" is the new section's name, so the loop index is advanced past it.
          iSectionNumber += 1
          iLooper += 1
          ' A repeated section name throws here; the exception is logged and the rest of the
          ' message is not parsed.
          SectionNameDictionary.Add(LCase(SplitMessage(iLooper)), iSectionNumber)
          ReDim Preserve SectionCollection(iSectionNumber)
          SectionCollection(iSectionNumber) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
          bReceivedMessage = True
        Else
          Dim tempItem As String = SplitMessage(iLooper)
          Dim iPos As Short = InStr(tempItem, "=")
          Dim sItem As String
          Dim sValue As String
          ' Only uid, class, source and target are kept from the header; other names such as v and
          ' hop are dropped.
          If iSectionNumber < 0 Then
            If iPos > 0 Then
              sItem = LCase(Trim(Left(tempItem, iPos - 1)))
              sValue = Trim(Mid(tempItem, iPos + 1))
              If sItem = "uid" Then
                sMsgUID = sValue
              ElseIf sItem = "class" Then
                sMsgClass = sValue
              ElseIf sItem = "source" Then
                sMsgSource = sValue
              ElseIf sItem = "target" Then
                sMsgTarget = sValue
              End If
            End If
          Else
            If iPos > 0 Then
              sItem = LCase(Trim(Left(tempItem, iPos - 1)))
              sValue = Trim(Mid(tempItem, iPos + 1))
              ' A repeated item name within one section throws, which likewise ends parsing.
              SectionCollection(iSectionNumber).Add(sItem, sValue)
            End If
          End If
        End If
      Next iLooper
    Catch ex As Exception

      hsWritelogFile("From XAP", ex.Message)

    End Try
  End Function

  ''' <summary>
  ''' Section and item names are matched ignoring case. Returns "Unknown" when either is absent and
  ''' "" if the lookup throws.
  ''' </summary>
  Public Function GetItem(ByRef sSection As String, ByRef sItem As String) As String
    Dim iSectionNumber As Short
    Try
      GetItem = "Unknown"
      If SectionNameDictionary.ContainsKey(sSection) Then
        iSectionNumber = SectionNameDictionary.Item(sSection)
        If SectionCollection(iSectionNumber).ContainsKey(sItem) Then
          GetItem = SectionCollection(iSectionNumber).Item(sItem)
        End If
      End If
    Catch ex As Exception

      hsWritelogFile("GetItem", ex.Message)
      GetItem = ""

    End Try
  End Function

  ''' <summary>
  ''' Empties the outgoing buffer; it must be called before AddHeader when an object is reused. The
  ''' argument is not read.
  ''' </summary>
  Public Function Init(ByRef sMessage As String) As Short
    fs.Reset_Renamed()
  End Function

  Public Property MsgClass() As String
    Get
      MsgClass = sMsgClass
    End Get
    Set(ByVal Value As String)
      sMsgClass = Value
    End Set
  End Property

  Public Property MsgSource() As String
    Get
      MsgSource = sMsgSource
    End Get
    Set(ByVal Value As String)
      sMsgSource = Value
    End Set
  End Property

  Public Property MsgTarget() As String
    Get
      MsgTarget = sMsgTarget
    End Get
    Set(ByVal Value As String)
      sMsgTarget = Value
    End Set
  End Property

  Public Property MsgUID() As String
    Get
      MsgUID = sMsgUID
    End Get
    Set(ByVal Value As String)
      sMsgUID = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns the received section names in lower case; with none, it returns a one-element array
  ''' holding "", never an empty array.
  ''' </summary>
  Public ReadOnly Property MsgSection() As String()
    Get
      Dim iL As Short = 0
      Dim msgSectionList() As String
      If SectionNameDictionary.Count = 0 Then
        ReDim Preserve msgSectionList(0)
        msgSectionList(0) = ""
      Else
        ReDim msgSectionList(SectionNameDictionary.Count - 1)
        For Each KVPair As KeyValuePair(Of String, String) In SectionNameDictionary
          msgSectionList(iL) = KVPair.Key
          iL += 1S
        Next
      End If
      MsgSection = msgSectionList
    End Get
  End Property

  ''' <summary>
  ''' Default indexer by section position; returns Nothing for an index out of range or before any
  ''' section has been parsed.
  ''' </summary>
  Default Public ReadOnly Property msgCollection(ByVal Index As Short) As Dictionary(Of String, String)
    Get
      Try
        Return SectionCollection(Index)
      Catch ex As Exception
        Err.Clear()
        Return Nothing
      End Try

    End Get
  End Property

  ''' <summary>
  ''' Appends the closing brace for the last section opened by AddSection.
  ''' </summary>
  Public Function ToXap() As String
    ToXap = fs.Value & "}" & Chr(10)

  End Function

End Class
