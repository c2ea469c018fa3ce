' Watches the third modem's serial replies for AT error results and turns each recognised code
' into a history row through carga_hst_db and a labelled entry through agrega_lb. Two fields carry
' state from one event to the next: resto3 holds text that has no line break yet, and contador3
' counts events so that, starting from 0, every 101st event inserts a marker row into sms_msj_3
' through dbs. Each event runs in a fixed order: count, read and split, check for +CME ERROR:,
' check for +CMS ERROR:, then log the chunk. An exception anywhere stops that order, and only the
' exception's message is logged.
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Threading
Imports ADODB
Imports System.Web
Imports System.Math
Imports System.Web.HttpUtility
Imports System.Object

Partial Public Class Frm_pri
    ''' <summary>
    ''' Handles one DataReceived event for the third modem's port. Each event sees only what
    ''' ReadExisting returns at that moment, so one reply can arrive split over two events, or
    ''' several replies can arrive in one. The text after the chunk's last line break, a reply not
    ''' ended yet, waits in resto3 for the next event. Parsing works on each chunk as a whole, not
    ''' line by line.
    ''' Known +CME codes write a history row and a described log entry, and codes 0 and 1 also reset
    ''' the modem. Known +CMS codes write a row and an entry with no reset. Every chunk is then
    ''' logged raw.
    ''' </summary>
    Private Sub SerialPort3_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort3.DataReceived
        ' Holds resto3 joined with the newly read text, and is then cut down to the complete lines
        ' only. The +CME and +CMS searches, both log calls and the error strings all read this one
        ' value.
        Dim datos As String
        ' The +CME chain uses err_int and pos_err, and the +CMS chain uses err_int2 and pos_err2.
        ' Keeping them apart lets both chains run on the same chunk without one overwriting the
        ' other's position or code. Val returns a Double, and assigning it here converts it to
        ' Integer, so a whole-number code such as 772.0 becomes 772.
        Dim err_int, err_int2, pos_err, pos_err2 As Integer
        ' SerialPort raises DataReceived on a secondary thread, not on the form's UI thread, so
        ' everything below, including agrega_lb and carga_hst_db, runs on that thread. The Catch
        ' swallows every exception, so nothing escapes the event handler. When a failure happens
        ' after resto3 is updated, the complete lines in datos are neither parsed further nor
        ' buffered again, so they are not seen by the next event.
        Try

            ' The count goes up on every event, even one that delivers no complete line or nothing
            ' at all. It has nothing to do with how many replies or errors arrive. It only paces
            ' the marker insert below.
            contador3 += 1
            ' The test is strictly greater than 100. Starting from 0, events 1 to 100 only count
            ' up, event 101 makes contador3 101 and runs the insert, and the reset puts it back to
            ' 0, so the cycle repeats every 101 events.
            If contador3 > 100 Then
                ' The insert runs before the port is read. If Execute throws, the Catch logs the
                ' message, ReadExisting is never called, and the bytes stay in the port's buffer
                ' for a later event. contador3 also stays above 100, so the next event tries the
                ' insert again.
                dbs.Execute("insert into sms_msj_3(cuenta)values('@')")
                ' This line is reached only when Execute returned normally, so the count is
                ' cleared only after a marker row was written.
                contador3 = 0
            End If
            ' ReadExisting returns whatever the port has buffered at this moment, which may be
            ' part of a line, several lines or an empty string. Putting resto3 first restores the
            ' unfinished tail of the last event in front of the new text, so a reply split across
            ' two events is joined again before any search runs.
            datos = resto3 & SerialPort3.ReadExisting()
            ' InStrRev gives the position of the last vbLf, or 0 when there is none. With 0, Mid
            ' from 1 returns the whole string, so everything stays pending. For example, "OK" &
            ' vbCrLf & "+CMS ER" has its last vbLf at position 4, so resto3 becomes "+CMS ER".
            ' When the text ends with vbLf, Mid starts one past the end and resto3 becomes empty.
            resto3 = Mid(datos, InStrRev(datos, vbLf) + 1)
            ' Left takes everything up to and including the last vbLf. With no vbLf it takes 0
            ' characters, giving an empty string, so neither error check matches. String.Trim then
            ' removes leading and trailing white space, including the final carriage return and
            ' line feed, so "OK" & vbCrLf becomes "OK". Line breaks between replies inside the
            ' chunk are kept.
            datos = Strings.Left(datos, InStrRev(datos, vbLf)).Trim()
            ' InStr finds only the first occurrence, so when one chunk holds two +CME replies only
            ' the first one's code is read and acted on. A chunk with no +CME reply skips the
            ' whole chain.
            If InStr(datos, "+CME ERROR:") > 0 Then
                'error en el modem
                pos_err = InStr(InStr(datos, "+CME ERROR:"), datos, ":")
                ' The search for the colon starts at the prefix, so it is the error's own colon
                ' even when an earlier reply in the chunk contains one. Four characters after
                ' it are read, and Val skips the leading space and stops at the first non-digit.
                ' For example, "+CME ERROR: 10" gives " 10", which reads as 10, and "+CME ERROR:
                ' 772" gives " 772", which reads as 772. With the space, at most three digits fit,
                ' so a longer code is cut: " 1234" is read as 123. Text after the colon that does
                ' not start with a digit, or nothing at all, reads as 0.
                err_int = Val(Mid(datos, pos_err + 1, 4))
                ' With the parse above, a +CME reply whose text after the colon does not start
                ' with a digit also gives 0. Such a reply therefore takes this Phone failure
                ' branch, writes that history row and resets modem 3. Codes with no branch in this
                ' chain, such as 8, 9 or 19, write no history row and no described entry, and they
                ' appear only in the raw log at the end.
                If err_int = 0 Then
                    ' The arguments are the modem label, the date as yyyy-MM-dd, the time in the
                    ' short format of the current culture, and a description. Each call reads Now
                    ' separately, so the date and the time come from two readings of the clock.
                    ' Every branch in both chains builds its row the same way and changes only the
                    ' description.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Phone failure") 'Phone failure
                    ' The whole trimmed chunk is passed, not just the error line, so any other
                    ' replies in the same chunk appear with the description. Because the chunk is
                    ' logged again unlabelled at the end, each recognised error shows up twice in
                    ' the log.
                    agrega_lb(datos, "Phone failure - Módem 3")
                    ' The history row and log entry are written before the reset, so the cause is
                    ' kept even if reset_modem throws.
                    reset_modem(3)
                ElseIf err_int = 1 Then
                    ' Code 1 is handled like code 0: the history row and the log entry come first
                    ' and then the reset. These two are the only branches in either chain that
                    ' call reset_modem.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - No connection to phone") 'No connection to phone"
                    agrega_lb(datos, "No connection to phone - Módem 3")
                    ' This resets modem 3 for the second of the two reset codes. It runs inside
                    ' the Try, so an exception from it is caught and logged below, and the raw log
                    ' of this chunk is skipped.
                    reset_modem(3)
                ElseIf err_int = 2 Then
                    ' From code 2 on, the +CME branches only record and log, and the modem is not
                    ' reset. The chain skips numbers, for example 8, 9 and 19, and any code that
                    ' is skipped matches no branch.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error -Modem -  Phone adapter link reserved") 'Phone adapter link reserved
                    agrega_lb(datos, "Phone adapter link reserved - Módem 3")
                ElseIf err_int = 3 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error -Modem -  Operation not allowed") 'Operation not allowed
                    agrega_lb(datos, "Operation not allowed - Módem 3")
                ElseIf err_int = 4 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem -  Operation not supported") 'Operation not supported
                    agrega_lb(datos, "Operation not supported - Módem 3")
                ElseIf err_int = 5 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PH_SIM PIN required") 'PH_SIM PIN required"
                    agrega_lb(datos, "PH_SIM PIN required - Módem 3")
                ElseIf err_int = 6 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PH_FSIM PIN required") 'PH_FSIM PIN required"
                    agrega_lb(datos, "PH_FSIM PIN required - Módem 3")
                ElseIf err_int = 7 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PH_FSIM PUK required") 'PH_FSIM PUK required"
                    agrega_lb(datos, "PH_FSIM PUK required - Módem 3")
                ElseIf err_int = 10 Then
                    ' Codes 10 to 18 form one run. A code below 10 that is written with a leading
                    ' zero, such as "+CME ERROR: 03", still parses to 3, because Val ignores
                    ' leading zeros, and it is handled by the branch above.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM not inserted ") 'SIM not inserted
                    agrega_lb(datos, "SIM not inserted - Módem 3")
                ElseIf err_int = 11 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM PIN required") 'SIM PIN required
                    agrega_lb(datos, "SIM PIN required - Módem 3")
                ElseIf err_int = 12 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM PUK required") 'SIM PUK required"
                    agrega_lb(datos, "SIM PUK required - Módem 3")
                ElseIf err_int = 13 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM failure") 'SIM failure"
                    agrega_lb(datos, "SIM failure - Módem 3")
                ElseIf err_int = 14 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM busy") 'SIM busy"
                    agrega_lb(datos, "SIM busy - Módem 3")
                ElseIf err_int = 15 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM wrong") 'SIM wrong"
                    agrega_lb(datos, "SIM wrong - Módem 3")
                ElseIf err_int = 16 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Incorrect password") 'Incorrect password"
                    agrega_lb(datos, "Incorrect password - Módem 3")
                ElseIf err_int = 17 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM PIN2 required") 'SIM PIN2 required"
                    agrega_lb(datos, "SIM PIN2 required - Módem 3")
                ElseIf err_int = 18 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM PUK2 required") 'SIM PUK2 required"
                    agrega_lb(datos, "SIM PUK2 required - Módem 3")
                ElseIf err_int = 20 Then
                    ' The history texts start with "Error - Modem -", while the +CMS chain starts
                    ' with "Error - Red Celular -". The prefix is what tells the two chains apart
                    ' in history, because several agrega_lb labels, such as "Memory full - Módem
                    ' 3", are the same in both chains.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Memory full") 'Memory full"
                    agrega_lb(datos, "Memory full - Módem 3")
                ElseIf err_int = 21 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid index") 'Invalid index"
                    agrega_lb(datos, "Invalid index - Módem 3")
                ElseIf err_int = 22 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Not found") 'Not found"
                    agrega_lb(datos, "Not found - Módem 3")
                ElseIf err_int = 23 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Memory failure") 'Memory failure"
                    agrega_lb(datos, "Memory failure - Módem 3")
                ElseIf err_int = 24 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Text string too long") 'Text string too long"
                    agrega_lb(datos, "Text string too long - Módem 3")
                ElseIf err_int = 25 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid characters in text string") 'Invalid characters in text string"
                    agrega_lb(datos, "Invalid characters in text string - Módem 3")
                ElseIf err_int = 26 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Dial string too long") 'Dial string too long"
                    agrega_lb(datos, "Dial string too long - Módem 3")
                ElseIf err_int = 27 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid characters in dial string") 'Invalid characters in dial string"
                    agrega_lb(datos, "Invalid characters in dial string - Módem 3")
                ElseIf err_int = 30 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - No network service") 'No network service"
                    agrega_lb(datos, "No network service - Módem 3")
                ElseIf err_int = 31 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network timeout") 'Network timeout"
                    agrega_lb(datos, "Network timeout - Módem 3")
                ElseIf err_int = 32 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network not allowed, emergency calls only") 'Network not allowed, emergency calls only"
                    agrega_lb(datos, "Network not allowed, emergency calls only - Módem 3")
                ElseIf err_int = 40 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network personalization PIN required") 'Network personalization PIN required"
                    agrega_lb(datos, "Network personalization PIN required - Módem 3")
                ElseIf err_int = 41 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network personalization PUK required") 'Network personalization PUK required"
                    agrega_lb(datos, "Network personalization PUK required - Módem 3")
                ElseIf err_int = 42 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network subset personalization PIN required") 'Network subset personalization PIN required"
                    agrega_lb(datos, "Network subset personalization PIN required - Módem 3")
                ElseIf err_int = 43 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Network subset personalization PUK required") 'Network subset personalization PUK required"
                    agrega_lb(datos, "Network subset personalization PUK required - Módem 3")
                ElseIf err_int = 44 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Service provider personalization PIN required") 'Service provider personalization PIN required"
                    agrega_lb(datos, "Service provider personalization PIN required - Módem 3")
                ElseIf err_int = 45 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Service provider personalization PUK required") 'Service provider personalization PUK required"
                    agrega_lb(datos, "Service provider personalization PUK required - Módem 3")
                ElseIf err_int = 46 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Corporate personalization PIN required") 'Corporate personalization PIN required"
                    agrega_lb(datos, "Corporate personalization PIN required - Módem 3")
                ElseIf err_int = 47 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Corporate personalization PUK required") 'Corporate personalization PUK required"
                    agrega_lb(datos, "Corporate personalization PUK required - Módem 3")
                ElseIf err_int = 48 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PH-SIM PUK required") 'PH-SIM PUK required"
                    agrega_lb(datos, "PH-SIM PUK required - Módem 3")
                ElseIf err_int = 100 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Unknown error") 'Unknown error"
                    agrega_lb(datos, "Unknown error - Módem 3")
                ElseIf err_int = 103 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Illegal MS") 'Illegal MS"
                    agrega_lb(datos, "Illegal MS - Módem 3")
                ElseIf err_int = 106 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Illegal ME") 'Illegal ME"
                    agrega_lb(datos, "Illegal ME - Módem 3")
                ElseIf err_int = 107 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - GPRS services not allowed") 'GPRS services not allowed"
                    agrega_lb(datos, "GPRS services not allowed - Módem 3")
                ElseIf err_int = 111 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PLMN not allowed") 'PLMN not allowed"
                    agrega_lb(datos, "PLMN not allowed - Módem 3")
                ElseIf err_int = 112 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Location area not allowed") 'Location area not allowed"
                    agrega_lb(datos, "Location area not allowed - Módem 3")
                ElseIf err_int = 113 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Roaming not allowed in this location area") 'Roaming not allowed in this location area"
                    agrega_lb(datos, "Roaming not allowed in this location area - Módem 3")
                ElseIf err_int = 126 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Operation temporary not allowed") 'Operation temporary not allowed"
                    agrega_lb(datos, "Operation temporary not allowed - Módem 3")
                ElseIf err_int = 132 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Service operation not supported") 'Service operation not supported"
                    agrega_lb(datos, "Service operation not supported - Módem 3")
                ElseIf err_int = 133 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Requested service option not subscribed") 'Requested service option not subscribed"
                    agrega_lb(datos, "Requested service option not subscribed - Módem 3")
                ElseIf err_int = 134 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Service option temporary out of order") 'Service option temporary out of order"
                    agrega_lb(datos, "Service option temporary out of order - Módem 3")
                ElseIf err_int = 148 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Unspecified GPRS error") 'Unspecified GPRS error"
                    agrega_lb(datos, "Unspecified GPRS error - Módem 3")
                ElseIf err_int = 149 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - PDP authentication failure") 'PDP authentication failure"
                    agrega_lb(datos, "PDP authentication failure - Módem 3")
                ElseIf err_int = 150 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid mobile class") 'Invalid mobile class"
                    agrega_lb(datos, "Invalid mobile class - Módem 3")
                ElseIf err_int = 256 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Operation temporarily not allowed") 'Operation temporarily not allowed"
                    agrega_lb(datos, "Operation temporarily not allowed - Módem 3")
                ElseIf err_int = 257 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Call barred") 'Call barred"
                    agrega_lb(datos, "Call barred - Módem 3")
                ElseIf err_int = 258 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Phone is busy") 'Phone is busy"
                    agrega_lb(datos, "Phone is busy - Módem 3")
                ElseIf err_int = 259 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - User abort") 'User abort"
                    agrega_lb(datos, "User abort - Módem 3")
                ElseIf err_int = 260 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid dial string") 'Invalid dial string"
                    agrega_lb(datos, "Invalid dial string - Módem 3")
                ElseIf err_int = 261 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SS not executed") 'SS not executed"
                    agrega_lb(datos, "SS not executed - Módem 3")
                ElseIf err_int = 262 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM Blocked") 'SIM blocked"
                    agrega_lb(datos, "SIM Blocked - Módem 3")
                ElseIf err_int = 263 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - Invalid block") 'Invalid block"
                    agrega_lb(datos, "Invalid block - Módem 3")
                ElseIf err_int = 772 Then
                    ' 772 is the largest code in this chain and needs all four characters that are
                    ' read: " 772". Any code above 999 is cut to its first three digits and may
                    ' then fall on a different branch.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Modem - SIM powered down") 'SIM powered down"
                    agrega_lb(datos, "SIM powered down - Módem 3")
                End If
            End If
            ' This is a separate If, not an ElseIf of the +CME check, so a chunk holding both
            ' kinds of error runs both chains. It can then write two history rows and, through the
            ' +CME chain, still reset the modem. Like the +CME check, only the first +CMS reply in
            ' the chunk is examined.
            If InStr(datos, "+CMS ERROR:") > 0 Then
                'error en destino
                pos_err2 = InStr(InStr(datos, "+CMS ERROR:"), datos, ":")
                ' This uses the same parse as the +CME code, from the colon that ends "+CMS
                ' ERROR:", so when both error strings are present each chain reads its own
                ' number. Non-numeric text gives 0, and 0 has no branch here, so such a +CMS reply
                ' writes no history row.
                err_int2 = Val(Mid(datos, pos_err2 + 1, 4))
                ' The +CMS chain begins at 1 and has no branch for 0. No code in this chain calls
                ' reset_modem, so a +CMS error never restarts the modem.
                If err_int2 = 1 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unassigned number") 'Unassigned number"
                    agrega_lb(datos, "Unassigned number - Módem 3")
                ElseIf err_int2 = 8 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Operator determined barring") 'Operator determined barring"
                    agrega_lb(datos, "Operator determined barring - Módem 3")
                ElseIf err_int2 = 10 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Call bared") 'Call bared"
                    agrega_lb(datos, "Call bared - Módem 3")
                ElseIf err_int2 = 21 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Short message transfer rejected") 'Short message transfer rejected"
                    agrega_lb(datos, "Short message transfer rejected - Módem 3")
                ElseIf err_int2 = 27 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Destination out of service") 'Destination out of service"
                    agrega_lb(datos, "Destination out of service - Módem 3")
                ElseIf err_int2 = 28 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unindentified subscriber") 'Unidentified subscriber"
                    agrega_lb(datos, "Unindentified subscriber - Módem 3")
                ElseIf err_int2 = 29 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Facility rejected") 'Facility rejected"
                    agrega_lb(datos, "Facility rejected - Módem 3")
                ElseIf err_int2 = 30 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unknown subscriber") 'Unknown subscriber"
                    agrega_lb(datos, "Unknown subscriber - Módem 3")
                ElseIf err_int2 = 38 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Network out of order") 'Network out of order"
                    agrega_lb(datos, "Network out of order - Módem 3")
                ElseIf err_int2 = 41 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Temporary failure") 'Temporary failure"
                    agrega_lb(datos, "Temporary failure - Módem 3")
                ElseIf err_int2 = 42 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Congestion") 'Congestion"
                    agrega_lb(datos, "Congestion - Módem 3")
                ElseIf err_int2 = 47 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Recources unavailable") 'Recources unavailable"
                    agrega_lb(datos, "Recources unavailable - Módem 3")
                ElseIf err_int2 = 50 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Requested facility not subscribed") 'Requested facility not subscribed"
                    agrega_lb(datos, "Requested facility not subscribed - Módem 3")
                ElseIf err_int2 = 69 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Requested facility not implemented") 'Requested facility not implemented"
                    agrega_lb(datos, "Requested facility not implemented - Módem 3")
                ElseIf err_int2 = 81 Then
                    ' Labels are the description followed by " - Módem 3". That suffix is the only
                    ' thing that ties a log entry to this port when the same text comes from
                    ' another modem's handler.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid short message transfer reference value") 'Invalid short message transfer reference value"
                    agrega_lb(datos, "Invalid short message transfer reference value - Módem 3")
                ElseIf err_int2 = 95 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid message unspecified") 'Invalid message unspecified"
                    agrega_lb(datos, "Invalid message unspecified - Módem 3")
                ElseIf err_int2 = 96 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid mandatory information") 'Invalid mandatory information"
                    agrega_lb(datos, "Invalid mandatory information - Módem 3")
                ElseIf err_int2 = 97 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Message type non existent or not implemented") 'Message type non existent or not implemented"
                    agrega_lb(datos, "Message type non existent or not implemented - Módem 3")
                ElseIf err_int2 = 98 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Message not compatible with short message protocol") 'Message not compatible with short message protocol"
                    agrega_lb(datos, "Message not compatible with short message protocol - Módem 3")
                ElseIf err_int2 = 99 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Information element non-existent or not implemente") 'Information element non-existent or not implemente"
                    agrega_lb(datos, "Information element non-existent or not implemente - Módem 3")
                ElseIf err_int2 = 111 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Protocol error, unspecified") 'Protocol error, unspecified"
                    agrega_lb(datos, "Protocol error, unspecified - Módem 3")
                ElseIf err_int2 = 127 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Internetworking , unspecified") 'Internetworking , unspecified"
                    agrega_lb(datos, "Internetworking , unspecified - Módem 3")
                ElseIf err_int2 = 128 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Telematic internetworking not supported") 'Telematic internetworking not supported"
                    agrega_lb(datos, "Telematic internetworking not supported - Módem 3")
                ElseIf err_int2 = 129 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Short message type 0 not supported") 'Short message type 0 not supported"
                    agrega_lb(datos, "Short message type 0 not supported - Módem 3")
                ElseIf err_int2 = 130 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Cannot replace short message") 'Cannot replace short message"
                    agrega_lb(datos, "Cannot replace short message - Módem 3")
                ElseIf err_int2 = 143 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-PID error") 'Unspecified TP-PID error"
                    agrega_lb(datos, "Unspecified TP-PID error - Módem 3")
                ElseIf err_int2 = 144 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Data code scheme not supported") 'Data code scheme not supported"
                    agrega_lb(datos, "Data code scheme not supported - Módem 3")
                ElseIf err_int2 = 145 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Message class not supported") 'Message class not supported"
                    agrega_lb(datos, "Message class not supported - Módem 3")
                ElseIf err_int2 = 159 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-DCS error") 'Unspecified TP-DCS error"
                    agrega_lb(datos, "Unspecified TP-DCS error - Módem 3")
                ElseIf err_int2 = 160 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Command cannot be actioned") 'Command cannot be actioned"
                    agrega_lb(datos, "Command cannot be actioned - Módem 3")
                ElseIf err_int2 = 161 Then
                    ' Codes 330 and 331 write the same history text and the same log label, so the
                    ' two codes cannot be told apart afterwards.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Command unsupported") 'Command unsupported"
                    agrega_lb(datos, "Command unsupported - Módem 3")
                ElseIf err_int2 = 175 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-Command error") 'Unspecified TP-Command error"
                    agrega_lb(datos, "Unspecified TP-Command error - Módem 3")
                ElseIf err_int2 = 176 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - TPDU not supported") 'TPDU not supported"
                    agrega_lb(datos, "TPDU not supported - Módem 3")
                ElseIf err_int2 = 192 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SC busy") 'SC busy"
                    agrega_lb(datos, "SC busy - Módem 3")
                ElseIf err_int2 = 193 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - No SC subscription") 'No SC subscription"
                    agrega_lb(datos, "No SC subscription - Módem 3")
                ElseIf err_int2 = 194 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SC System failure") 'SC System failure"
                    agrega_lb(datos, "SC System failure - Módem 3")
                ElseIf err_int2 = 195 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid SME address") 'Invalid SME address"
                    agrega_lb(datos, "Invalid SME address - Módem 3")
                ElseIf err_int2 = 196 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Destination SME barred") 'Destination SME barred"
                    agrega_lb(datos, "Destination SME barred - Módem 3")
                ElseIf err_int2 = 197 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SM Rejected-Duplicate SM") 'SM Rejected-Duplicate SM"
                    agrega_lb(datos, "SM Rejected-Duplicate SM - Módem 3")
                ElseIf err_int2 = 198 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - TP-VPF not supported") 'TP-VPF not supported"
                    agrega_lb(datos, "TP-VPF not supported - Módem 3")
                ElseIf err_int2 = 199 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - TP-VP not supported") 'TP-VP not supported"
                    agrega_lb(datos, "TP-VP not supported - Módem 3")
                ElseIf err_int2 = 208 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - D0 SIM SMS Storage full") 'D0 SIM SMS Storage full"
                    agrega_lb(datos, "D0 SIM SMS Storage full - Módem 3")
                ElseIf err_int2 = 209 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - No SMS Storage capability in SIM") 'No SMS Storage capability in SIM"
                    agrega_lb(datos, "No SMS Storage capability in SIM - Módem 3")
                ElseIf err_int2 = 210 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Error in MS") 'Error in MS"
                    agrega_lb(datos, "Error in MS - Módem 3")
                ElseIf err_int2 = 211 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Memory capacity exceeded") 'Memory capacity exceeded"
                    agrega_lb(datos, "Memory capacity exceeded - Módem 3")
                ElseIf err_int2 = 212 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Sim application toolkit busy") 'Sim application toolkit busy"
                    agrega_lb(datos, "Sim application toolkit busy - Módem 3")
                ElseIf err_int2 = 213 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM data download error") 'SIM data download error"
                    agrega_lb(datos, "SIM data download error - Módem 3")
                ElseIf err_int2 = 255 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unspecified error cause") 'Unspecified error cause"
                    agrega_lb(datos, "Unspecified error cause - Módem 3")
                ElseIf err_int2 = 300 Then
                    ' The 300 series here repeats several +CME texts, for example SIM busy and
                    ' Memory full. Only the "Red Celular" prefix in the history row shows which
                    ' chain wrote it.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - ME Failure") 'ME Failure"
                    agrega_lb(datos, "ME Failure - Módem 3")
                ElseIf err_int2 = 301 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SMS service of ME reserved") 'SMS service of ME reserved"
                    agrega_lb(datos, "SMS service of ME reserved - Módem 3")
                ElseIf err_int2 = 302 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Operation not allowed") 'Operation not allowed"
                    agrega_lb(datos, "Operation not allowed - Módem 3")
                ElseIf err_int2 = 303 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Operation not supported") 'Operation not supported"
                    agrega_lb(datos, "Operation not supported - Módem 3")
                ElseIf err_int2 = 304 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid PDU mode parameter") 'Invalid PDU mode parameter"
                    agrega_lb(datos, "Invalid PDU mode parameter - Módem 3")
                ElseIf err_int2 = 305 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid Text mode parameter") 'Invalid Text mode parameter"
                    agrega_lb(datos, "Invalid Text mode parameter - Módem 3")
                ElseIf err_int2 = 310 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM not inserted") 'SIM not inserted"
                    agrega_lb(datos, "SIM not inserted - Módem 3")
                ElseIf err_int2 = 311 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM PIN required") 'SIM PIN required"
                    agrega_lb(datos, "SIM PIN required - Módem 3")
                ElseIf err_int2 = 312 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - PH-SIM PIN required") 'PH-SIM PIN required"
                    agrega_lb(datos, "PH-SIM PIN required - Módem 3")
                ElseIf err_int2 = 313 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM failure") 'SIM failure"
                    agrega_lb(datos, "SIM failure - Módem 3")
                ElseIf err_int2 = 314 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM busy") 'SIM busy"
                    agrega_lb(datos, "SIM busy - Módem 3")
                ElseIf err_int2 = 315 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM wrong") 'SIM wrong"
                    agrega_lb(datos, "SIM wrong - Módem 3")
                ElseIf err_int2 = 316 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM PUK required") 'SIM PUK required"
                    agrega_lb(datos, "SIM PUK required - Módem 3")
                ElseIf err_int2 = 317 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM PIN2 required") 'SIM PIN2 required"
                    agrega_lb(datos, "SIM PIN2 required - Módem 3")
                ElseIf err_int2 = 318 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM PUK2 required") 'SIM PUK2 required"
                    agrega_lb(datos, "SIM PUK2 required - Módem 3")
                ElseIf err_int2 = 320 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Memory failure") 'Memory failure"
                    agrega_lb(datos, "Memory failure - Módem 3")
                ElseIf err_int2 = 321 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid memory index") 'Invalid memory index"
                    agrega_lb(datos, "Invalid memory index - Módem 3")
                ElseIf err_int2 = 322 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Memory full") 'Memory full"
                    agrega_lb(datos, "Memory full - Módem 3")
                ElseIf err_int2 = 330 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - No network service") 'No network service"
                    agrega_lb(datos, "No network service - Módem 3")
                ElseIf err_int2 = 331 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - No network service") 'No network service"
                    agrega_lb(datos, "No network service - Módem 3")
                ElseIf err_int2 = 332 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Network timeout") 'Network timeout"
                    agrega_lb(datos, "Network timeout - Módem 3")
                ElseIf err_int2 = 340 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - No +CNMA expected") 'No +CNMA expected"
                    agrega_lb(datos, "No +CNMA expected - Módem 3")
                ElseIf err_int2 = 500 Then
                    ' Codes 500 to 538 are the highest that the four-character read handles here.
                    ' As in the +CME chain, any code with four digits or more is cut to three
                    ' digits first.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unknown error") 'Unknown error"
                    agrega_lb(datos, "Unknown error - Módem 3")
                ElseIf err_int2 = 512 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - User abort") 'User abort"
                    agrega_lb(datos, "User abort - Módem 3")
                ElseIf err_int2 = 513 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Unable to store") 'Unable to store"
                    agrega_lb(datos, "Unable to store - Módem 3")
                ElseIf err_int2 = 514 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid Status") 'Invalid Status"
                    agrega_lb(datos, "Invalid Status - Módem 3")
                ElseIf err_int2 = 515 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Device busy or Invalid Character in string") 'Device busy or Invalid Character in string"
                    agrega_lb(datos, "Device busy or Invalid Character in string - Módem 3")
                ElseIf err_int2 = 516 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid length") 'Invalid length"
                    agrega_lb(datos, "Invalid length - Módem 3")
                ElseIf err_int2 = 517 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid character in PDU") 'Invalid character in PDU"
                    agrega_lb(datos, "Invalid character in PDU - Módem 3")
                ElseIf err_int2 = 518 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid parameter") 'Invalid parameter"
                    agrega_lb(datos, "Invalid parameter - Módem 3")
                ElseIf err_int2 = 519 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid length or character") 'Invalid length or character"
                    agrega_lb(datos, "Invalid length or character - Módem 3")
                ElseIf err_int2 = 520 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid character in text") 'Invalid character in text"
                    agrega_lb(datos, "Invalid character in text - Módem 3")
                ElseIf err_int2 = 521 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Timer expired") 'Timer expired"
                    agrega_lb(datos, "Timer expired - Módem 3")
                ElseIf err_int2 = 522 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Operation temporary not allowed") 'Operation temporary not allowed"
                    agrega_lb(datos, "Operation temporary not allowed - Módem 3")
                ElseIf err_int2 = 532 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - SIM not ready") 'SIM not ready"
                    agrega_lb(datos, "SIM not ready - Módem 3")
                ElseIf err_int2 = 534 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Cell Broadcast error unknown") 'Cell Broadcast error unknown"
                    agrega_lb(datos, "Cell Broadcast error unknown - Módem 3")
                ElseIf err_int2 = 535 Then
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Protocol stack busy") 'Protocol stack busy"
                    agrega_lb(datos, "Protocol stack busy - Módem 3")
                ElseIf err_int2 = 538 Then
                    ' Code 538 writes the same text as code 518, so in history and in the log the
                    ' two codes look identical.
                    carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), "Error - Red Celular - Invalid parameter") 'Invalid parameter"
                    agrega_lb(datos, "Invalid parameter - Módem 3")
                End If
            End If
            ' This runs on every event that reaches it without an exception, whether or not an
            ' error matched. When the chunk had no line break, datos is an empty string and an
            ' empty entry is logged. Here the label is just "Módem 3", with no description.
            agrega_lb(datos, "Módem 3")
        Catch ex As Exception

            ' Only the exception's message is logged, under the same label as normal entries, with
            ' no stack trace and without the chunk that was being handled. The handler then
            ' returns normally, and the next DataReceived event starts again from resto3 as it was
            ' left.
            agrega_lb(ex.Message, "Módem 3")
        End Try
    End Sub
End Class
