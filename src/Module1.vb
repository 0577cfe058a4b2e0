''' <summary>
''' Wraps the IEEE-488 routines exported by IEEE_32M.DLL for callers that work with Short values and
''' 1-based arrays. Each wrapper calls one declared entry point with Integer locals, then narrows
''' the status, length or poll result into the caller's Short ByRef arguments. The string readers
''' enter and receive give the DLL a buffer of maxlen spaces and cut it to the reported length.
''' tarray and rarray repack a 1-based array through a 32768-element Short buffer that starts at
''' index 0. The module keeps no state of its own between calls.
''' </summary>
Module Module1
    ''' <summary>
    ''' These codes are typed Short, while the declared routines take Integer, so passing one to
    ''' them widens it without loss.
    ''' </summary>
    Public Const IEEEListener As Short = 0
    Public Const IEEE488SD As Short = 1
    Public Const IEEEDMA As Short = 2
    Public Const IEEEFIFO As Short = 3
    Public Const IEEEIOBASE As Short = 100
    Public Const IEEETIMEOUT As Short = 200
    Public Const IEEEINPUTEOS As Short = 201
    Public Const IEEEOUTPUTEOS1 As Short = 202
    Public Const IEEEOUTPUTEOS2 As Short = 203
    Public Const IEEEBOARDSELECT As Short = 204
    Public Const IEEEDMACHANNEL As Short = 205

    ''' <summary>
    ''' The number after @ in each Alias is the total byte size of the stdcall arguments, four per
    ''' Integer or pointer, so _ieee_initialize@8 expects two 32-bit values; changing a parameter's
    ''' type or count breaks that match.
    ''' </summary>
    Declare Sub initialize Lib "IEEE_32M.DLL" Alias "_ieee_initialize@8" (addr As Integer, level As Integer)
    Declare Sub boardselect Lib "IEEE_32M.DLL" Alias "_ieee_boardselect@4" (bd As Integer)
    Declare Sub settimeout Lib "IEEE_32M.DLL" Alias "_ieee_settimeout@4" (ms As Integer)
    Declare Sub setoutputEOS Lib "IEEE_32M.DLL" Alias "_ieee_setoutputEOS@8" (c1 As Integer, c2 As Integer)
    Declare Sub setinputEOS Lib "IEEE_32M.DLL" Alias "_ieee_setinputEOS@4" (e As Integer)
    ''' <summary>
    ''' Parameters without ByRef pass by value, while status and the other ByRef Integers pass a
    ''' pointer that the DLL writes its result through.
    ''' </summary>
    Declare Sub IEsend Lib "IEEE_32M.DLL" Alias "_ieee_send@16" _
                (addr As Integer, ByVal s As String, slen As Integer, ByRef status As Integer)
    Declare Sub IEenter Lib "IEEE_32M.DLL" Alias "_ieee_enter@20" _
                (ByVal r As String, maxlen As Integer, ByRef slen As Integer, addr As Integer, ByRef status As Integer)
    Declare Sub IEtrans Lib "IEEE_32M.DLL" Alias "_ieee_transmit@12" _
                (ByVal cmd As String, slen As Integer, ByRef status As Integer)
    Declare Sub IEreceive Lib "IEEE_32M.DLL" Alias "_ieee_receive@16" _
                (ByVal s As String, slen As Integer, ByRef llen As Integer, ByRef status As Integer)
    Declare Sub IEspoll Lib "IEEE_32M.DLL" Alias "_ieee_spoll@12" _
                (addr As Integer, ByRef spoll As Integer, ByRef status As Integer)
    Declare Sub IEppoll Lib "IEEE_32M.DLL" Alias "_ieee_ppoll@4" (ByRef ppoll As Integer)
    ''' <summary>
    ''' buf is ByRef As Short so that passing an array's first element, as tarray and rarray do with
    ''' temp(0), gives the DLL the address where the packed data starts.
    ''' </summary>
    Declare Sub IEtarray Lib "IEEE_32M.DLL" Alias "_ieee_tarray@16" _
                (ByRef buf As Short, count As Integer, eoi As Integer, ByRef status As Integer)
    Declare Sub IErarray Lib "IEEE_32M.DLL" Alias "_ieee_rarray@16" _
                (ByRef buf As Short, count As Integer, ByRef slen As Integer, ByRef status As Integer)
    Declare Sub setport Lib "IEEE_32M.DLL" Alias "_ieee_setport@8" (board As Integer, port As Integer)
    Declare Sub dmachannel Lib "IEEE_32M.DLL" Alias "_ieee_dmachannel@4" (ch As Integer)
    Declare Sub Enable488EX Lib "IEEE_32M.DLL" Alias "_ieee_enable_488ex@4" (en As Integer)
    Declare Sub Enable488SD Lib "IEEE_32M.DLL" Alias "_ieee_enable_488sd@8" _
                (en As Integer, t As Integer)
    Declare Function srq Lib "IEEE_32M.DLL" Alias "_ieee_srq@0" () As Integer
    Declare Function ListenerPresent Lib "IEEE_32M.DLL" Alias "_ieee_listener_present@4" _
                (addr As Integer) As Integer
    Declare Function GpibBoardPresent Lib "IEEE_32M.DLL" Alias "_ieee_board_present@0" () As Integer
    Declare Function GPIBFeature Lib "IEEE_32M.DLL" Alias "_ieee_feature@4" (f As Integer) As Integer

    Public Sub enter(ByRef s As String, ByRef maxlen As Short, ByRef l As Short, ByRef addr As Short, ByRef status As Short)

        Dim st As Integer
        Dim n As Integer

        ' The maxlen spaces give the DLL room for up to maxlen characters; Left then drops the
        ' unused tail using the length reported in n, so a reply of length 0 yields an empty
        ' string.
        s = Space(maxlen)
        IEenter(s, maxlen, n, addr, st)
        ' Assigning the Integer n to the Short l throws an OverflowException for values above
        ' 32767.
        l = n
        s = Left(s, l)
        status = st

    End Sub

    Public Sub receive(ByRef s As String, ByRef maxlen As Short, ByRef l As Short, ByRef status As Short)

        Dim st As Integer
        Dim n As Integer

        s = Space(maxlen)
        ' This uses the same fill-and-trim buffer handling as enter, but without an address
        ' argument.
        IEreceive(s, maxlen, n, st)
        l = n
        s = Left(s, l)
        status = st

    End Sub

    Public Sub send(ByRef addr As Short, ByRef s As String, ByRef status As Short)

        Dim st As Integer

        ' The length argument is always the constant -1; the length of s is never computed here.
        IEsend(addr, s, -1, st)
        status = st

    End Sub

    Public Sub transmit(ByRef cmd As String, ByRef status As Short)

        Dim st As Integer

        ' As in send, the length is fixed at -1, and only the status comes back.
        IEtrans(cmd, -1, st)
        status = st

    End Sub

    Public Sub spoll(addr As Short, ByRef poll As Short, ByRef status As Short)

        Dim st As Integer
        Dim p As Integer

        ' The DLL writes its poll result into p, and both values reach the caller narrowed to
        ' Short.
        IEspoll(addr, p, st)
        poll = p
        status = st

    End Sub

    Public Sub ppoll(ByRef poll As Short)

        Dim p As Integer

        ' Unlike the other wrappers, this one returns no status, only the poll value.
        IEppoll(p)
        poll = p

    End Sub

    ''' <summary>
    ''' count is a byte count packed two per Short, so ceil(count/2) elements are copied from buf
    ''' starting at index 1 into temp from index 0, where the DLL starts sending. temp holds 32768
    ''' Shorts, so a count above 65536 runs the loop past its end.
    ''' </summary>
    Public Sub tarray(ByRef buf As Object, count As Integer, eoi As Short, ByRef status As Short)

        Dim lim As Object
        Dim st As Integer
        Dim i As Object
        Dim temp(0 To 32767) As Short

        ' The / operator yields a Double in lim: count 6 gives 3, and count 7 gives 3.5 + 1 = 4.5,
        ' so the For loop stops after i reaches 4.
        If (count And 1) = 0 Then
            lim = count / 2
        Else
            lim = (count / 2) + 1
        End If
        For i = 1 To lim
            temp(i - 1) = buf(i)
        Next i
        ' The DLL receives the original byte count, not lim, together with the address of temp's
        ' first element.
        IEtarray(temp(0), count, eoi, st)
        status = st
    End Sub

    ''' <summary>
    ''' The DLL fills temp from index 0 and reports the received byte count in l. Then ceil(l/2)
    ''' Shorts are copied into buf from index 1, so l 7 copies 4, and buf must be large enough for
    ''' that.
    ''' </summary>
    Public Sub rarray(ByRef buf As Object, count As Integer, ByRef l As Short, ByRef status As Short)

        Dim lim As Object
        Dim i As Object
        Dim st, n As Integer
        Dim temp(0 To 32767) As Short

        ' The DLL fills temp from its start, taking count as its limit argument, and reports the
        ' received length in n.
        IErarray(temp(0), count, n, st)
        l = n
        status = st
        ' When l is 0, lim is 0, the loop body never runs, and buf is left unchanged.
        If (l And 1) = 0 Then
            lim = l / 2
        Else
            lim = (l / 2) + 1
        End If
        For i = 1 To lim
            buf(i) = temp(i - 1)
        Next i
    End Sub

End Module
