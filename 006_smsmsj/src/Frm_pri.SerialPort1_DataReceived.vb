Imports System.IO.Ports

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, not the form's UI thread. Every entry
    ''' made here is tagged for modem 1 and every reset targets modem 1, matching SerialPort1.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived
        ' serial ends up holding only the complete lines from this event, plus any partial reply
        ' left over from an earlier one. The locals here start at zero on every call. contador1
        ' and resto1 are declared outside this method, so they are what carries state from one
        ' receive event to the next.
        Dim serial As String
        ' p holds the position of the colon that ends the first "+CME ERROR:" in the chunk. It is
        ' set and read only inside the +CME branch.
        Dim p As Integer
        ' p1 holds the numeric +CME code that picks one branch of the ElseIf chain. It is read
        ' only after Val assigns it, so its starting value of 0 never selects a branch by itself.
        Dim p1 As Integer
        ' p2 holds the colon position for "+CMS ERROR:", as p does for +CME. A chunk with both
        ' prefixes therefore keeps the two positions separate.
        Dim p2 As Integer
        ' p3 holds the +CMS code. A number's meaning depends on the prefix, not the number alone.
        ' For example, +CME 30 records "No network service" and resets the modem, while +CMS 30
        ' records "Unknown subscriber" and does not reset.
        Dim p3 As Integer
        ' Everything sits inside one Try: the counter, the read, and every database, list and
        ' reset call. The first exception abandons the rest of this event's work, and anything
        ' already written, such as a history row, stays written.
        Try
            ' The counter is incremented before the port is read. On the 101st event after a reset
            ' it writes one marker row, so the number of rows in sms_msj_1 times 101 approximates
            ' the number of receive events. If the insert throws, the counter is not reset and the
            ' port is not read in this call. The next event tries the insert again and reads both
            ' chunks together.
            contador1 = contador1 + 1
            If contador1 > 100 Then
                ' The cuenta value is a fixed literal, so these rows differ only in when they were
                ' inserted.
                dbs.Execute("insert into sms_msj_1(cuenta)values('@')")
                ' The counter goes back to 0 instead of being reduced by 101, so each marker row
                ' starts a fresh count. It counts events, not replies. A read that brings several
                ' replies at once still adds only 1.
                contador1 = 0
            End If
            ' ReadExisting returns whatever bytes are buffered at this moment. That can be part of
            ' a reply or several replies, so the text after the last line break, a reply not ended
            ' yet, waits in resto1 and is joined to the next read. Trim strips the line breaks the
            ' modem sends around replies. If the port is closed, ReadExisting throws and the catch
            ' block shows the message.
            serial = resto1 & SerialPort1.ReadExisting
            ' resto1 is assigned only after ReadExisting returns, so a failed read keeps the
            ' earlier partial reply. Example: resto1 is empty and the read gives "OK" & vbCrLf &
            ' "+CM". The last vbLf is at 4, so resto1 becomes "+CM". If the text ends with vbLf,
            ' Mid starts past the end and resto1 becomes empty. If there is no vbLf at all,
            ' InStrRev gives 0 and the whole text moves into resto1.
            resto1 = Mid(serial, InStrRev(serial, vbLf) + 1)
            ' With no vbLf, Left(serial, 0) is empty, so this event decodes nothing and only adds
            ' an empty raw entry at the end. Trim acts only on the two ends, so line breaks
            ' between replies stay inside serial. An error line still waiting in resto1 is not
            ' searched until a later event brings its line break.
            serial = Strings.Left(serial, InStrRev(serial, vbLf)).Trim()
            ' InStr is 1-based and returns 0 when the text is absent, so "> 0" means the prefix
            ' occurs somewhere in the chunk, not necessarily at its start.
            If InStr(serial, "+CME ERROR:") > 0 Then
                ' The search for ":" starts at the prefix itself, so the colon found is the one
                ' that ends "+CME ERROR:", not an earlier colon elsewhere in the chunk. Only the
                ' first "+CME ERROR:" in a chunk is decoded; later ones appear only in the raw
                ' line added at the end.
                p = InStr(InStr(serial, "+CME ERROR:"), serial, ":")
                ' Val skips the leading space and stops at the first non-digit, and only four
                ' characters after the colon are read, so the code may be at most three digits
                ' after one space. For "+CME ERROR: 10" the prefix starts at 1, the colon is at 11
                ' and Mid(serial, 12, 4) gives " 10", which yields 10. If no digits follow the
                ' colon, Val returns 0, so a missing or non-numeric code is handled exactly like
                ' code 0, including the reset.
                p1 = Val(Mid(serial, p + 1, 4))
                ' Only +CME codes 0, 1, 10, 13, 15, 22, 30, 31 and 100 call reset_modem. All other
                ' known codes are logged and displayed only. A code with no branch writes nothing
                ' to history and appears only in the raw line added at the end.
                If p1 = 0 Then
                    ' In every branch the history row is written first, then the list entry, then
                    ' any reset. If carga_hst_db throws, the list entry and the reset for that
                    ' reply are skipped, and only the exception text is shown. The date is
                    ' "yyyy-MM-dd" so it sorts as text. The short time has no seconds, so errors
                    ' in the same minute share a time stamp.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Phone failure")
                    ' The first argument is the whole trimmed chunk, not only the error line.
                    ' Another reply that arrived in the same read, such as an earlier "OK", is
                    ' carried in the decoded entry too. Only the second argument tells this entry
                    ' apart from the raw one added at the end.
                    agrega_lb(serial, "Phone failure - Módem 1")
                    ' The reset runs only after the history row and the list entry, so the fault
                    ' is recorded even if the modem stops answering afterwards.
                    reset_modem(1)
                ElseIf p1 = 1 Then
                    ' Code 1 follows the same three steps as code 0. If agrega_lb throws here, the
                    ' reset for this reply and the raw entry are both skipped, and the catch block
                    ' adds the exception text instead.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - No connection to phone")
                    agrega_lb(serial, "No connection to phone - Módem 1")
                    ' If reset_modem throws, the history row and decoded entry are already
                    ' written. The raw entry at the end is skipped and the exception message takes
                    ' its place. Every reset in this handler passes 1, whichever code triggered
                    ' it.
                    reset_modem(1)
                ElseIf p1 = 2 Then
                    ' This history text has no "Error - Modem -" prefix, so a search of history on
                    ' that prefix skips code 2.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Phone adapter link reserved")
                    ' Val stops at the first character it cannot read as part of a number.
                    ' Example: "+CME ERROR: 2" followed by vbCrLf and "OK". Mid reads " 2"
                    ' followed by the carriage return and line feed, and Val stops at the carriage
                    ' return, so p1 is 2.
                    agrega_lb(serial, "Phone adapter link reserved - Módem 1")
                ElseIf p1 = 3 Then
                    ' This history text is spaced "Error -Modem -". A search on the prefix "Error
                    ' - Modem -" does not match code 3 rows, though the list text is unaffected.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error -Modem -  Operation not allowed")
                    agrega_lb(serial, "Operation not allowed - Módem 1")
                ElseIf p1 = 4 Then
                    ' Code 4's history text has two spaces before "Operation", as code 3's does.
                    ' An exact match on the full text has to keep both spaces.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem -  Operation not supported")
                    agrega_lb(serial, "Operation not supported - Módem 1")
                ElseIf p1 = 5 Then
                    ' Codes 5, 6 and 7 are logged and shown without a reset, like codes 2 to 4.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_SIM PIN required")
                    agrega_lb(serial, "PH_SIM PIN required - Módem 1")
                ElseIf p1 = 6 Then
                    ' Codes 5 to 7 differ only in the words after "PH_". A search for "PH_SIM"
                    ' finds code 5 but not codes 6 or 7.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_FSIM PIN required")
                    agrega_lb(serial, "PH_FSIM PIN required - Módem 1")
                ElseIf p1 = 7 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_FSIM PUK required")
                    agrega_lb(serial, "PH_FSIM PUK required - Módem 1")

                ElseIf p1 = 10 Then
                    ' Codes 8 and 9 have no branch. "+CME ERROR: 8" falls through the whole chain
                    ' and appears only as the raw entry.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM not inserted")
                    agrega_lb(serial, "SIM not inserted - Módem 1")
                    ' Code 10 resets, but codes 11 and 12, right after it, do not.
                    reset_modem(1)
                ElseIf p1 = 11 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PIN required")
                    agrega_lb(serial, "SIM PIN required - Módem 1")
                ElseIf p1 = 12 Then
                    ' The history text for code 12 ends with a space that its list text lacks. An
                    ' exact comparison against history has to include that space.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PUK required ")
                    agrega_lb(serial, "SIM PUK required - Módem 1")
                ElseIf p1 = 13 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM failure")
                    agrega_lb(serial, "SIM failure - Módem 1")
                    ' Code 13 resets, while code 14, "SIM busy", is logged and shown only.
                    reset_modem(1)
                ElseIf p1 = 14 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM busy")
                    agrega_lb(serial, "SIM busy - Módem 1")
                ElseIf p1 = 15 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM wrong")
                    agrega_lb(serial, "SIM wrong - Módem 1")
                    ' Code 15 resets. Codes 16, 17 and 18 after it do not.
                    reset_modem(1)
                ElseIf p1 = 16 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Incorrect password")
                    agrega_lb(serial, "Incorrect password - Módem 1")
                ElseIf p1 = 17 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PIN2 required")
                    agrega_lb(serial, "SIM PIN2 required - Módem 1")
                ElseIf p1 = 18 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PUK2 required")
                    agrega_lb(serial, "SIM PUK2 required - Módem 1")

                ElseIf p1 = 20 Then
                    ' Code 19 has no branch. Of codes 20 to 27, only 22 resets.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Memory full")
                    agrega_lb(serial, "Memory full - Módem 1")
                ElseIf p1 = 21 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid index")
                    agrega_lb(serial, "Invalid index - Módem 1")
                ElseIf p1 = 22 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Not found")
                    agrega_lb(serial, "Not found - Módem 1")
                    ' Trace for "+CME ERROR: 22": the colon is at 11 and Mid reads " 22", so p1 is
                    ' 22. This writes the "Not found" history row and list entry, then calls
                    ' reset_modem(1).
                    reset_modem(1)
                ElseIf p1 = 23 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Memory failure")
                    agrega_lb(serial, "Memory failure - Módem 1")
                ElseIf p1 = 24 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Text string too long")
                    agrega_lb(serial, "Text string too long - Módem 1")
                ElseIf p1 = 25 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid characters in text string")
                    agrega_lb(serial, "Invalid characters in text string - Módem 1")
                ElseIf p1 = 26 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Dial string too long")
                    agrega_lb(serial, "Dial string too long - Módem 1")
                ElseIf p1 = 27 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid characters in dial string")
                    agrega_lb(serial, "Invalid characters in dial string - Módem 1")

                ElseIf p1 = 30 Then
                    ' Codes 28 and 29 have no branch. Codes 30 and 31 both reset, while 32, which
                    ' also names the network, does not.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - No network service")
                    agrega_lb(serial, "No network service - Módem 1")
                    reset_modem(1)
                ElseIf p1 = 31 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network timeout")
                    agrega_lb(serial, "Network timeout - Módem 1")
                    reset_modem(1)
                ElseIf p1 = 32 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network not allowed, emergency calls only")
                    agrega_lb(serial, "Network not allowed, emergency calls only - Módem 1")

                ElseIf p1 = 40 Then
                    ' Codes 33 to 39 have no branch. Codes 40 to 48 are logged and shown without a
                    ' reset.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network personalization PIN required")
                    agrega_lb(serial, "Network personalization PIN required - Módem 1")
                ElseIf p1 = 41 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network personalization PUK required")
                    agrega_lb(serial, "Network personalization PUK required - Módem 1")
                ElseIf p1 = 42 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network subset personalization PIN required")
                    agrega_lb(serial, "Network subset personalization PIN required - Módem 1")
                ElseIf p1 = 43 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network subset personalization PUK required")
                    agrega_lb(serial, "Network subset personalization PUK required - Módem 1")
                ElseIf p1 = 44 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service provider personalization PIN required")
                    agrega_lb(serial, "Service provider personalization PIN required - Módem 1")
                ElseIf p1 = 45 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service provider personalization PUK required")
                    agrega_lb(serial, "Service provider personalization PUK required - Módem 1")
                ElseIf p1 = 46 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Corporate personalization PIN required")
                    agrega_lb(serial, "Corporate personalization PIN required - Módem 1")
                ElseIf p1 = 47 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Corporate personalization PUK required")
                    agrega_lb(serial, "Corporate personalization PUK required - Módem 1")
                ElseIf p1 = 48 Then
                    ' Code 48 is written "PH-SIM" with a hyphen, while codes 5 to 7 use
                    ' underscores. A text search over these rows has to try both forms.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH-SIM PUK required")
                    agrega_lb(serial, "PH-SIM PUK required - Módem 1")

                ElseIf p1 = 100 Then
                    ' Code 100 is the highest code in the chain that resets. Every handled code
                    ' above it is logged and shown only.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Unknown error")
                    agrega_lb(serial, "Unknown error - Módem 1")
                    reset_modem(1)
                ElseIf p1 = 103 Then
                    ' Codes 101 and 102 have no branch. From 103 upward the handled codes have
                    ' gaps, and a code in a gap appears only as the raw entry.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Illegal MS")
                    agrega_lb(serial, "Illegal MS - Módem 1")
                ElseIf p1 = 106 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Illegal ME")
                    agrega_lb(serial, "Illegal ME - Módem 1")
                ElseIf p1 = 107 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - GPRS services not allowed")
                    agrega_lb(serial, "GPRS services not allowed - Módem 1")
                ElseIf p1 = 111 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PLMN not allowed")
                    agrega_lb(serial, "PLMN not allowed - Módem 1")
                ElseIf p1 = 112 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Location area not allowed")
                    agrega_lb(serial, "Location area not allowed - Módem 1")
                ElseIf p1 = 113 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Roaming not allowed in this location area")
                    agrega_lb(serial, "Roaming not allowed in this location area - Módem 1")
                ElseIf p1 = 126 Then
                    ' Code 126 is worded "temporary" and code 256 "temporarily". A history search
                    ' for this condition has to use both texts.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Operation temporary not allowed")
                    agrega_lb(serial, "Operation temporary not allowed - Módem 1")
                ElseIf p1 = 132 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service operation not supported")
                    agrega_lb(serial, "Service operation not supported - Módem 1")
                ElseIf p1 = 133 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Requested service option not subscribed")
                    agrega_lb(serial, "Requested service option not subscribed - Módem 1")
                ElseIf p1 = 134 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service option temporary out of order")
                    agrega_lb(serial, "Service option temporary out of order - Módem 1")

                ElseIf p1 = 148 Then
                    ' Codes 135 to 147 have no branch. Codes 148, 149 and 150 are logged and shown
                    ' only.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Unspecified GPRS error")
                    agrega_lb(serial, "Unspecified GPRS error - Módem 1")
                ElseIf p1 = 149 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PDP authentication failure")
                    agrega_lb(serial, "PDP authentication failure - Módem 1")
                ElseIf p1 = 150 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid mobile class")
                    agrega_lb(serial, "Invalid mobile class - Módem 1")

                ElseIf p1 = 256 Then
                    ' Codes 256 to 263 are handled consecutively, and none of them resets.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Operation temporarily not allowed")
                    agrega_lb(serial, "Operation temporarily not allowed - Módem 1")
                ElseIf p1 = 257 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Call barred")
                    agrega_lb(serial, "Call barred - Módem 1")
                ElseIf p1 = 258 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Phone is busy")
                    agrega_lb(serial, "Phone is busy - Módem 1")
                ElseIf p1 = 259 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - User abort")
                    agrega_lb(serial, "User abort - Módem 1")
                ElseIf p1 = 260 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid dial string")
                    agrega_lb(serial, "Invalid dial string - Módem 1")
                ElseIf p1 = 261 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SS not executed")
                    agrega_lb(serial, "SS not executed - Módem 1")
                ElseIf p1 = 262 Then
                    ' "SIM Blocked" (262) is logged and shown only, while "SIM failure" under code
                    ' 13 resets.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM Blocked")
                    agrega_lb(serial, "SIM Blocked - Módem 1")
                ElseIf p1 = 263 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid block")
                    agrega_lb(serial, "Invalid block - Módem 1")

                ElseIf p1 = 772 Then
                    ' Code 772 is the largest +CME code handled, and " 772" fills the
                    ' four-character read exactly. Written without a space, ":7720" would read
                    ' "7720", and Val would give 7720, which has no branch.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM powered down")
                    agrega_lb(serial, "SIM powered down - Módem 1")
                End If
            End If
            ' This check is a separate If, not an ElseIf, so a chunk that contains both a +CME and
            ' a +CMS error has both decoded. Separate variables keep the two positions and codes
            ' apart.
            If InStr(serial, "+CMS ERROR:") > 0 Then
                ' The colon is found the same way as for +CME. The prefix "+CMS ERROR:" is also 11
                ' characters, so for "+CMS ERROR: 500" Mid reads " 500" and Val gives 500.
                p2 = InStr(InStr(serial, "+CMS ERROR:"), serial, ":")
                ' Trace for "OK" & vbCrLf & "+CMS ERROR: 30": the prefix starts at 5 and its colon
                ' is at 15. Mid(serial, 16, 4) returns " 30", the only three characters left, so
                ' p3 is 30.
                p3 = Val(Mid(serial, p2 + 1, 4))
                ' No +CMS code calls reset_modem, including the SIM and network codes (310 to 332)
                ' that have reset counterparts under +CME. A code of 0, from a missing or
                ' non-numeric value, has no branch here and produces no history row.
                If p3 = 1 Then
                    ' History rows for +CMS codes carry "Red Celular" where +CME rows carry
                    ' "Modem". The on-screen text has no such tag, so a message that exists in
                    ' both families, such as "SIM busy", looks the same in the list and can only
                    ' be told apart in history.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unassigned number")
                    ' Code 1 is the lowest +CMS code handled. Codes 2 to 7 and any other unlisted
                    ' number fall through to the raw entry only.
                    agrega_lb(serial, "Unassigned number - Módem 1")
                ElseIf p3 = 8 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operator determined barring")
                    agrega_lb(serial, "Operator determined barring - Módem 1")
                ElseIf p3 = 10 Then
                    ' This text is spelled "Call bared", while +CME 257 uses "Call barred". A
                    ' search for one spelling misses the other.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Call bared")
                    agrega_lb(serial, "Call bared - Módem 1")

                ElseIf p3 = 21 Then
                    ' Codes 11 to 20 have no branch. Codes 21 and 27 to 30 are logged and shown
                    ' only.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Short message transfer rejected")
                    agrega_lb(serial, "Short message transfer rejected - Módem 1")
                ElseIf p3 = 27 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Destination out of service")
                    agrega_lb(serial, "Destination out of service - Módem 1")
                ElseIf p3 = 28 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unindentified subscriber")
                    agrega_lb(serial, "Unindentified subscriber - Módem 1")
                ElseIf p3 = 29 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Facility rejected")
                    agrega_lb(serial, "Facility rejected - Módem 1")
                ElseIf p3 = 30 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unknown subscriber")
                    agrega_lb(serial, "Unknown subscriber - Módem 1")

                ElseIf p3 = 38 Then
                    ' Codes 31 to 37 have no branch. Codes 38, 41, 42 and 47 each add one history
                    ' row and one entry.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Network out of order")
                    agrega_lb(serial, "Network out of order - Módem 1")
                ElseIf p3 = 41 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Temporary failure")
                    agrega_lb(serial, "Temporary failure - Módem 1")
                ElseIf p3 = 42 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Congestion")
                    agrega_lb(serial, "Congestion - Módem 1")
                ElseIf p3 = 47 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Recources unavailable")
                    agrega_lb(serial, "Recources unavailable - Módem 1")

                ElseIf p3 = 50 Then
                    ' Code 50 is handled, but codes 51 to 68 have no branch.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Requested facility not subscribed")
                    agrega_lb(serial, "Requested facility not subscribed - Módem 1")
                ElseIf p3 = 69 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Requested facility not implemented")
                    agrega_lb(serial, "Requested facility not implemented - Módem 1")

                ElseIf p3 = 81 Then
                    ' Code 81 stands alone between 70 and 94. Every other code in that range
                    ' appears only as the raw entry.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid short message transfer reference value")
                    agrega_lb(serial, "Invalid short message transfer reference value - Módem 1")

                ElseIf p3 = 95 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid message unspecified")
                    agrega_lb(serial, "Invalid message unspecified - Módem 1")
                ElseIf p3 = 96 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid mandatory information")
                    agrega_lb(serial, "Invalid mandatory information - Módem 1")
                ElseIf p3 = 97 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message type non existent or not implemented")
                    agrega_lb(serial, "Message type non existent or not implemented - Módem 1")
                ElseIf p3 = 98 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message not compatible with short message protocol")
                    agrega_lb(serial, "Message not compatible with short message protocol - Módem 1")
                ElseIf p3 = 99 Then
                    ' The history and list text for code 99 ends in "implemente" as written. An
                    ' exact comparison has to use that same text.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Information element non-existent or not implemente")
                    agrega_lb(serial, "Information element non-existent or not implemente - Módem 1")

                ElseIf p3 = 111 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Protocol error, unspecified")
                    agrega_lb(serial, "Protocol error, unspecified - Módem 1")

                ElseIf p3 = 127 Then
                    ' This text has a space before the comma, "Internetworking , unspecified". An
                    ' exact match has to include it.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Internetworking , unspecified")
                    agrega_lb(serial, "Internetworking , unspecified - Módem 1")
                ElseIf p3 = 128 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Telematic internetworking not supported")
                    agrega_lb(serial, "Telematic internetworking not supported - Módem 1")
                ElseIf p3 = 129 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Short message type 0 not supported")
                    agrega_lb(serial, "Short message type 0 not supported - Módem 1")
                ElseIf p3 = 130 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Cannot replace short message")
                    agrega_lb(serial, "Cannot replace short message - Módem 1")

                ElseIf p3 = 143 Then
                    ' Codes 131 to 142 have no branch. Codes 143, 144, 145 and 159 are logged and
                    ' shown only.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-PID error")
                    agrega_lb(serial, "Unspecified TP-PID error - Módem 1")
                ElseIf p3 = 144 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Data code scheme not supported")
                    agrega_lb(serial, "Data code scheme not supported - Módem 1")
                ElseIf p3 = 145 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message class not supported")
                    agrega_lb(serial, "Message class not supported - Módem 1")
                ElseIf p3 = 159 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-DCS error")
                    agrega_lb(serial, "Unspecified TP-DCS error - Módem 1")

                ElseIf p3 = 160 Then
                    ' Codes 160 and 161 are handled, and 162 to 174 are not.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Command cannot be actioned")
                    agrega_lb(serial, "Command cannot be actioned - Módem 1")
                ElseIf p3 = 161 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Command unsupported")
                    agrega_lb(serial, "Command unsupported - Módem 1")

                ElseIf p3 = 175 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-Command error")
                    agrega_lb(serial, "Unspecified TP-Command error - Módem 1")
                ElseIf p3 = 176 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TPDU not supported")
                    agrega_lb(serial, "TPDU not supported - Módem 1")

                ElseIf p3 = 192 Then
                    ' Codes 192 to 199 are handled consecutively, and each adds one history row
                    ' and one entry.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SC busy")
                    agrega_lb(serial, "SC busy - Módem 1")
                ElseIf p3 = 193 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No SC subscription")
                    agrega_lb(serial, "No SC subscription - Módem 1")
                ElseIf p3 = 194 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SC System failure")
                    agrega_lb(serial, "SC System failure - Módem 1")
                ElseIf p3 = 195 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid SME address")
                    agrega_lb(serial, "Invalid SME address - Módem 1")
                ElseIf p3 = 196 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Destination SME barred")
                    agrega_lb(serial, "Destination SME barred - Módem 1")
                ElseIf p3 = 197 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SM Rejected-Duplicate SM")
                    agrega_lb(serial, "SM Rejected-Duplicate SM - Módem 1")

                ElseIf p3 = 198 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TP-VPF not supported")
                    agrega_lb(serial, "TP-VPF not supported - Módem 1")
                ElseIf p3 = 199 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TP-VP not supported")
                    agrega_lb(serial, "TP-VP not supported - Módem 1")

                ElseIf p3 = 208 Then
                    ' Codes 200 to 207 have no branch. Codes 208 to 213 are handled consecutively.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - D0 SIM SMS Storage full")
                    agrega_lb(serial, "D0 SIM SMS Storage full - Módem 1")
                ElseIf p3 = 209 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No SMS Storage capability in SIM")
                    agrega_lb(serial, "No SMS Storage capability in SIM - Módem 1")

                ElseIf p3 = 210 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Error in MS")
                    agrega_lb(serial, "Error in MS - Módem 1")
                ElseIf p3 = 211 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory capacity exceeded")
                    agrega_lb(serial, "Memory capacity exceeded - Módem 1")
                ElseIf p3 = 212 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Sim application toolkit busy")
                    agrega_lb(serial, "Sim application toolkit busy - Módem 1")
                ElseIf p3 = 213 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM data download error")
                    agrega_lb(serial, "SIM data download error - Módem 1")

                ElseIf p3 = 255 Then
                    ' Code 255 is the only code handled between 214 and 299.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified error cause")
                    agrega_lb(serial, "Unspecified error cause - Módem 1")

                ElseIf p3 = 300 Then
                    ' Codes 302 and 303 show the same list text as +CME 3 and 4. Only the history
                    ' rows tell the families apart.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - ME Failure")
                    agrega_lb(serial, "ME Failure - Módem 1")
                ElseIf p3 = 301 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SMS service of ME reserved")
                    agrega_lb(serial, "SMS service of ME reserved - Módem 1")
                ElseIf p3 = 302 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation not allowed")
                    agrega_lb(serial, "Operation not allowed - Módem 1")
                ElseIf p3 = 303 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation not supported")
                    agrega_lb(serial, "Operation not supported - Módem 1")
                ElseIf p3 = 304 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid PDU mode parameter")
                    agrega_lb(serial, "Invalid PDU mode parameter - Módem 1")
                ElseIf p3 = 305 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid Text mode parameter")
                    agrega_lb(serial, "Invalid Text mode parameter - Módem 1")

                ElseIf p3 = 310 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM not inserted")
                    agrega_lb(serial, "SIM not inserted - Módem 1")
                ElseIf p3 = 311 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PIN required")
                    agrega_lb(serial, "SIM PIN required - Módem 1")
                ElseIf p3 = 312 Then
                    ' Code 312 is written "PH-SIM PIN required" with a hyphen, while +CME code 5
                    ' uses "PH_SIM". Searches over history have to try both.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - PH-SIM PIN required")
                    agrega_lb(serial, "PH-SIM PIN required - Módem 1")
                ElseIf p3 = 313 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM failure")
                    agrega_lb(serial, "SIM failure - Módem 1")
                ElseIf p3 = 314 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM busy")
                    agrega_lb(serial, "SIM busy - Módem 1")
                ElseIf p3 = 315 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM wrong")
                    agrega_lb(serial, "SIM wrong - Módem 1")
                ElseIf p3 = 316 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PUK required")
                    agrega_lb(serial, "SIM PUK required - Módem 1")
                ElseIf p3 = 317 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PIN2 required")
                    agrega_lb(serial, "SIM PIN2 required - Módem 1")
                ElseIf p3 = 318 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PUK2 required")
                    agrega_lb(serial, "SIM PUK2 required - Módem 1")

                ElseIf p3 = 320 Then
                    ' Code 319 has no branch. Codes 320 to 322 are logged and shown.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory failure")
                    agrega_lb(serial, "Memory failure - Módem 1")
                ElseIf p3 = 321 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid memory index")
                    agrega_lb(serial, "Invalid memory index - Módem 1")
                ElseIf p3 = 322 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory full")
                    agrega_lb(serial, "Memory full - Módem 1")

                ElseIf p3 = 330 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No network service")
                    agrega_lb(serial, "No network service - Módem 1")
                ElseIf p3 = 331 Then
                    ' Code 331 is stored with the same history and list text as 330, so the two
                    ' cannot be told apart after the fact.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No network service")
                    agrega_lb(serial, "No network service - Módem 1")
                ElseIf p3 = 332 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Network timeout")
                    agrega_lb(serial, "Network timeout - Módem 1")

                ElseIf p3 = 340 Then
                    ' Code 340 is the only code handled between 333 and 499.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No +CNMA expected")
                    agrega_lb(serial, "No +CNMA expected - Módem 1")

                ElseIf p3 = 500 Then
                    ' +CMS 500 shows the same "Unknown error" list text as +CME 100. The +CME code
                    ' also calls reset_modem; this one does not.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unknown error")
                    agrega_lb(serial, "Unknown error - Módem 1")

                ElseIf p3 = 512 Then
                    ' Codes 501 to 511 have no branch. Codes 512 to 522 are handled consecutively.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - User abort")
                    agrega_lb(serial, "User abort - Módem 1")
                ElseIf p3 = 513 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unable to store")
                    agrega_lb(serial, "Unable to store - Módem 1")
                ElseIf p3 = 514 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid Status")
                    agrega_lb(serial, "Invalid Status - Módem 1")
                ElseIf p3 = 515 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Device busy or Invalid Character in string")
                    agrega_lb(serial, "Device busy or Invalid Character in string - Módem 1")
                ElseIf p3 = 516 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid length")
                    agrega_lb(serial, "Invalid length - Módem 1")
                ElseIf p3 = 517 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid character in PDU")
                    agrega_lb(serial, "Invalid character in PDU - Módem 1")
                ElseIf p3 = 518 Then
                    ' Codes 518 and 538 write the same history and list text, so, as with 330 and
                    ' 331, they cannot be told apart afterwards.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid parameter")
                    agrega_lb(serial, "Invalid parameter - Módem 1")
                ElseIf p3 = 519 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid length or character")
                    agrega_lb(serial, "Invalid length or character - Módem 1")
                ElseIf p3 = 520 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid character in text")
                    agrega_lb(serial, "Invalid character in text - Módem 1")
                ElseIf p3 = 521 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Timer expired")
                    agrega_lb(serial, "Timer expired - Módem 1")
                ElseIf p3 = 522 Then
                    ' Code 522 shows the same list text as +CME 126, "Operation temporary not
                    ' allowed".
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation temporary not allowed")
                    agrega_lb(serial, "Operation temporary not allowed - Módem 1")

                ElseIf p3 = 532 Then
                    ' Codes 523 to 531 and 533 have no branch. Code 532 is logged and shown only.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM not ready")
                    agrega_lb(serial, "SIM not ready - Módem 1")

                ElseIf p3 = 534 Then
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Cell Broadcast error unknown")
                    agrega_lb(serial, "Cell Broadcast error unknown - Módem 1")
                ElseIf p3 = 535 Then
                    ' Codes 536 and 537 have no branch.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Protocol stack busy")
                    agrega_lb(serial, "Protocol stack busy - Módem 1")

                ElseIf p3 = 538 Then
                    ' Code 538 is the highest +CMS code handled. A chunk holding only "+CMS ERROR:
                    ' 600" gets no history row and no decoded entry, just the raw entry added
                    ' next.
                    carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid parameter")
                    agrega_lb(serial, "Invalid parameter - Módem 1")
                End If
            End If
            ' The raw chunk is always added after any decoded entry, so an error reply appears
            ' twice in the list, decoded first and then raw. A chunk that held only whitespace is
            ' added as an empty entry.
            agrega_lb(serial, "Módem 1")
        Catch ex As Exception
            ' All exceptions end here, whether from the marker insert, the port read, the history
            ' write or the reset. The handler never rethrows, so later receive events keep
            ' running. This label is spelled "Modem 1" without the accent, so it does not match
            ' entries tagged "Módem 1".
            agrega_lb(ex.Message, "Modem 1")
        End Try
    End Sub

End Class
