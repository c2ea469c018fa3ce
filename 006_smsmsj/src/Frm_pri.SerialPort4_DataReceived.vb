' Reads replies from the modem on the fourth serial port, rebuilds whole lines from partial reads,
' and turns "+CME ERROR:" and "+CMS ERROR:" replies into readable history rows and list entries.
' Two form-level fields carry state from one DataReceived event to the next. contador4 counts
' events and triggers an insert into sms_msj_4 on each 101st, and resto4 holds the unfinished tail
' of the previous read. Each event runs in a fixed order: count, read and split, CME scan, CMS
' scan, then a final list entry with the whole read. Error text is written through carga_hst_db
' and agrega_lb, and CME codes 0 and 1 also call reset_modem(4), while any exception ends the
' event with only its message listed.
Imports RemotePhoneService.Sms
Imports RemotePhoneService.Usb
Imports System.Threading

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The .NET SerialPort raises DataReceived on a secondary thread, not the UI thread, so every
    ''' call made below, including carga_hst_db, agrega_lb, reset_modem and the database insert, is
    ''' made from that thread. Neither sender nor e is read: e.EventType is not checked, so an Eof
    ''' event follows the same path as a Chars event.
    ''' </summary>
    Private Sub SerialPort4_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort4.DataReceived
        ' datos holds the trimmed text of one read. Both blocks search it, and it is listed at
        ' the end. The pos_err/err_int and pos_err2/err_int2 pairs keep the colon position and the
        ' parsed code separately for the CME and the CMS blocks.
        Dim datos As String
        Dim pos_err As Integer
        Dim err_int As Integer
        Dim pos_err2 As Integer
        Dim err_int2 As Integer
        ' Everything from the counter to the final list entry sits in one Try, so a failure at any
        ' step ends the event: later steps are skipped and only the exception message reaches the
        ' list. If the failure comes after resto4 has been updated, the complete lines of this
        ' read are neither listed nor parsed again, because they are no longer in resto4 or in the
        ' port buffer.
        Try

            ' contador4 lives on the form and counts DataReceived events, not lines or replies, so
            ' a read that ends without a line break still advances it. Starting from 0, the test
            ' first passes on the 101st event, the insert runs and the counter returns to 0, so
            ' the insert repeats once every 101 events.
            contador4 = contador4 + 1
            If contador4 > 100 Then
                ' Writes a row to sms_msj_4 with only the cuenta column given, as the literal '@';
                ' no value from the modem goes into this statement. It runs before the port is
                ' read, so if Execute throws, the Catch ends the event before ReadExisting and the
                ' received bytes stay in the port buffer until a later event reads them.
                dbs.Execute("insert into sms_msj_4(cuenta)values('@')")
                ' Reached only when Execute returns. After a failed insert the counter stays above
                ' 100, so each following event tries the insert again until one succeeds.
                contador4 = 0
            End If

            ' ReadExisting returns only what is in the receive buffer at this moment. One modem
            ' reply can be split across several events, and several replies can arrive in one. The
            ' text after the last line break, a reply not ended yet, waits in resto4 and is joined
            ' to the next read. Trim only strips the ends of the read, so line breaks inside a
            ' combined read stay in the text.
            datos = resto4 & SerialPort4.ReadExisting()
            ' Worked example: with datos = "OK" & vbCrLf & "+CMS ER", InStrRev finds the line feed
            ' at position 4 and resto4 becomes "+CMS ER", held for the next event. With no line
            ' feed InStrRev returns 0 and Mid from 1 keeps the whole text in resto4; with a line
            ' feed at the very end Mid starts past the end and resto4 becomes empty. This line
            ' must run before the next one, which overwrites datos.
            resto4 = Mid(datos, InStrRev(datos, vbLf) + 1)
            ' Keeps the text up to and including the last line feed, then Trim drops the outer
            ' carriage return and line feed, so the example above leaves "OK". When the read holds
            ' no line feed, Left with length 0 gives an empty string, neither error block matches,
            ' and the final list entry gets empty text; such text builds up in resto4 across
            ' events until a line feed arrives.
            datos = Strings.Left(datos, InStrRev(datos, vbLf)).Trim()

            ' The match needs the full prefix, colon included.
            If InStr(datos, "+CME ERROR:") > 0 Then
                ' The code is read after the colon of "+CME ERROR:": the search starts at the
                ' prefix, so an earlier reply line with its own colon in the same read is passed.
                pos_err = InStr(InStr(datos, "+CME ERROR:"), datos, ":", CompareMethod.Binary)
                ' Worked example: for datos = "+CME ERROR: 13" the colon is at 11, Mid takes up to
                ' four characters from 12, here " 13", and Val skips the leading space and returns
                ' 13, which selects Case 13. Val stops at the carriage return of a following line,
                ' so " 13" & vbCr still gives 13. A code written as words or left out gives 0 and
                ' lands in Case 0. Val returns a Double, converted to Integer on assignment.
                err_int = Val(Mid(datos, pos_err + 1, 4))
                ' Only the first "+CME ERROR:" in a read is parsed, because both InStr calls find
                ' the first occurrence; a second CME reply in the same read reaches the list only
                ' inside datos at the end. There is no Case Else, so a code that is not in this
                ' table, such as 8 or 19, writes no history row and gets no labelled list entry.
                Select Case err_int
                    ' Each Case makes the same two calls in the same order: carga_hst_db with
                    ' "Módem 4", the date as four-digit year, month and day joined by hyphens, the
                    ' time from FormatDateTime ShortTime and a message starting "Error - Modem -
                    ' ", then agrega_lb with the read text and a short label ending in " - Módem
                    ' 4". Case 0 also receives replies whose code is not numeric, since Val
                    ' returns 0 for them.
                    Case 0
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Phone failure")
                        agrega_lb(datos, "Phone failure - Módem 4")
                        ' reset_modem(4) runs after the history row and the list entry, so a throw
                        ' in either call skips the reset and the Catch lists the message instead.
                        ' Case 0 and Case 1 are the only Cases in either table that call it.
                        reset_modem(4)
                    ' Same three steps as Case 0 with the code 1 text; "+CME ERROR: 1" gives the
                    ' window " 1" and so reaches this Case.
                    Case 1
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - No connection to phone")
                        agrega_lb(datos, "No connection to phone - Módem 4")
                        reset_modem(4)
                    ' From Case 2 on, the CME Cases only log and list; the modem is not reset for
                    ' these codes.
                    Case 2
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error -Modem -  Phone adapter link reserved")
                        agrega_lb(datos, "Phone adapter link reserved - Módem 4")
                    ' The label "Operation not allowed - Módem 4" also comes from CMS Case 302, so
                    ' in the list the two are told apart only by the read text passed with the
                    ' label; the history messages differ by their "Modem" and "Red Celular" parts.
                    Case 3
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error -Modem -  Operation not allowed")
                        agrega_lb(datos, "Operation not allowed - Módem 4")
                    ' This label matches the one from CMS Case 303, just as Case 3 matches Case
                    ' 302.
                    Case 4
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem -  Operation not supported")
                        agrega_lb(datos, "Operation not supported - Módem 4")
                    ' Codes 5 to 7 are consecutive, then the table skips 8 and 9; a reply with
                    ' either of those codes passes through the Select without a match.
                    Case 5
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PH_SIM PIN required")
                        agrega_lb(datos, "PH_SIM PIN required - Módem 4")
                    Case 6
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PH_FSIM PIN required")
                        agrega_lb(datos, "PH_FSIM PIN required - Módem 4")
                    Case 7
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PH_FSIM PUK required")
                        agrega_lb(datos, "PH_FSIM PUK required - Módem 4")
                    ' Worked example: "+CME ERROR: 10" gives pos_err 11 and the window " 10", so
                    ' err_int is 10 and this Case runs. The same number after "+CMS ERROR:" is
                    ' handled by the separate CMS table, where 10 has a different message.
                    Case 10
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM not inserted")
                        agrega_lb(datos, "SIM not inserted - Módem 4")
                    Case 11
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM PIN required")
                        agrega_lb(datos, "SIM PIN required - Módem 4")
                    Case 12
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM PUK required")
                        agrega_lb(datos, "SIM PUK required - Módem 4")
                    Case 13
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM failure")
                        agrega_lb(datos, "SIM failure - Módem 4")
                    Case 14
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM busy")
                        agrega_lb(datos, "SIM busy - Módem 4")
                    Case 15
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM wrong")
                        agrega_lb(datos, "SIM wrong - Módem 4")
                    Case 16
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Incorrect password")
                        agrega_lb(datos, "Incorrect password - Módem 4")
                    Case 17
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM PIN2 required")
                        agrega_lb(datos, "SIM PIN2 required - Módem 4")
                    Case 18
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM PUK2 required")
                        agrega_lb(datos, "SIM PUK2 required - Módem 4")
                    ' Code 19 has no Case, so the table jumps from 18 to 20.
                    Case 20
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Memory full")
                        agrega_lb(datos, "Memory full - Módem 4")
                    Case 21
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid index")
                        agrega_lb(datos, "Invalid index - Módem 4")
                    Case 22
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Not found")
                        agrega_lb(datos, "Not found - Módem 4")
                    Case 23
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Memory failure")
                        agrega_lb(datos, "Memory failure - Módem 4")
                    Case 24
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Text string too long")
                        agrega_lb(datos, "Text string too long - Módem 4")
                    Case 25
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid characters in text string")
                        agrega_lb(datos, "Invalid characters in text string - Módem 4")
                    Case 26
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Dial string too long")
                        agrega_lb(datos, "Dial string too long - Módem 4")
                    Case 27
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid characters in dial string")
                        agrega_lb(datos, "Invalid characters in dial string - Módem 4")
                    ' Codes 28 and 29 are skipped, so the table goes from 27 to 30, then on
                    ' through 32.
                    Case 30
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - No network service")
                        agrega_lb(datos, "No network service - Módem 4")
                    Case 31
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network timeout")
                        agrega_lb(datos, "Network timeout - Módem 4")
                    Case 32
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network not allowed, emergency calls only")
                        agrega_lb(datos, "Network not allowed, emergency calls only - Módem 4")
                    ' Codes 33 to 39 have no Case; from here 40 to 48 run without gaps.
                    Case 40
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network personalization PIN required")
                        agrega_lb(datos, "Network personalization PIN required - Módem 4")
                    Case 41
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network personalization PUK required")
                        agrega_lb(datos, "Network personalization PUK required - Módem 4")
                    Case 42
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network subset personalization PIN required")
                        agrega_lb(datos, "Network subset personalization PIN required - Módem 4")
                    Case 43
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Network subset personalization PUK required")
                        agrega_lb(datos, "Network subset personalization PUK required - Módem 4")
                    Case 44
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Service provider personalization PIN required")
                        agrega_lb(datos, "Service provider personalization PIN required - Módem 4")
                    Case 45
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Service provider personalization PUK required")
                        agrega_lb(datos, "Service provider personalization PUK required - Módem 4")
                    Case 46
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Corporate personalization PIN required")
                        agrega_lb(datos, "Corporate personalization PIN required - Módem 4")
                    Case 47
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Corporate personalization PUK required")
                        agrega_lb(datos, "Corporate personalization PUK required - Módem 4")
                    Case 48
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PH-SIM PUK required")
                        agrega_lb(datos, "PH-SIM PUK required - Módem 4")
                    ' Worked example: for "+CME ERROR: 100" the four characters read after the
                    ' colon are " 100", exactly filling the Mid window, so a three-digit code
                    ' still parses in full when one space follows the colon.
                    Case 100
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Unknown error")
                        agrega_lb(datos, "Unknown error - Módem 4")
                    ' After 100 the table lists 103, 106 and 107 and skips the codes between, so a
                    ' 101 or 102 passes through unmatched.
                    Case 103
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Illegal MS")
                        agrega_lb(datos, "Illegal MS - Módem 4")
                    Case 106
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Illegal ME")
                        agrega_lb(datos, "Illegal ME - Módem 4")
                    Case 107
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - GPRS services not allowed")
                        agrega_lb(datos, "GPRS services not allowed - Módem 4")
                    Case 111
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PLMN not allowed")
                        agrega_lb(datos, "PLMN not allowed - Módem 4")
                    Case 112
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Location area not allowed")
                        agrega_lb(datos, "Location area not allowed - Módem 4")
                    Case 113
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Roaming not allowed in this location area")
                        agrega_lb(datos, "Roaming not allowed in this location area - Módem 4")
                    ' The message for 126 differs from the one for 256 only in "temporary" against
                    ' "temporarily"; in history the two codes are told apart by that word alone.
                    Case 126
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Operation temporary not allowed")
                        agrega_lb(datos, "Operation temporary not allowed - Módem 4")
                    Case 132
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Service operation not supported")
                        agrega_lb(datos, "Service operation not supported - Módem 4")
                    Case 133
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Requested service option not subscribed")
                        agrega_lb(datos, "Requested service option not subscribed - Módem 4")
                    Case 134
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Service option temporary out of order")
                        agrega_lb(datos, "Service option temporary out of order - Módem 4")
                    Case 148
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Unspecified GPRS error")
                        agrega_lb(datos, "Unspecified GPRS error - Módem 4")
                    Case 149
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - PDP authentication failure")
                        agrega_lb(datos, "PDP authentication failure - Módem 4")
                    Case 150
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid mobile class")
                        agrega_lb(datos, "Invalid mobile class - Módem 4")
                    Case 256
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Operation temporarily not allowed")
                        agrega_lb(datos, "Operation temporarily not allowed - Módem 4")
                    Case 257
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Call barred")
                        agrega_lb(datos, "Call barred - Módem 4")
                    Case 258
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Phone is busy")
                        agrega_lb(datos, "Phone is busy - Módem 4")
                    Case 259
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - User abort")
                        agrega_lb(datos, "User abort - Módem 4")
                    Case 260
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid dial string")
                        agrega_lb(datos, "Invalid dial string - Módem 4")
                    Case 261
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SS not executed")
                        agrega_lb(datos, "SS not executed - Módem 4")
                    Case 262
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM Blocked")
                        agrega_lb(datos, "SIM Blocked - Módem 4")
                    Case 263
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - Invalid block")
                        agrega_lb(datos, "Invalid block - Módem 4")
                    ' Case 772 is the largest CME code handled; "+CME ERROR: 772" yields the
                    ' window " 772" and matches. With two spaces after the colon the window would
                    ' hold "  77", Val would give 77, and no Case would match.
                    Case 772
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Modem - SIM powered down")
                        agrega_lb(datos, "SIM powered down - Módem 4")
                End Select


            End If

            ' This check does not depend on the CME block above, and no Else joins them. If one
            ' read holds both prefixes, both blocks run, each with the code after its own prefix.
            If InStr(datos, "+CMS ERROR:") > 0 Then
                ' The inner InStr finds the prefix and the outer one searches from there for a
                ' colon, which is the prefix's own colon because "+CMS ERROR" holds none before
                ' it, so pos_err2 is always the prefix position plus 10.
                pos_err2 = InStr(InStr(datos, "+CMS ERROR:"), datos, ":", CompareMethod.Binary)
                ' The parse is the same as in the CME block and has the same limits. The code must
                ' follow the colon of the prefix, only three digits fit after the space, and
                ' text that is not a number reads as 0. There is no Case 0 in the CMS table, so a
                ' CMS reply with an unreadable code writes no history row.
                err_int2 = Val(Mid(datos, pos_err2 + 1, 4))
                ' As in the CME block, only the first CMS prefix in the read is parsed and there
                ' is no Case Else. Each Case makes one carga_hst_db call with a message starting
                ' "Error - Red Celular - " and one agrega_lb call with a label ending in " - Módem
                ' 4"; none of them resets the modem.
                Select Case err_int2
                    ' Worked example: with datos = "OK" & vbCrLf & "+CMS ERROR: 1", the prefix is
                    ' at 5, the colon at 15, Mid from 16 gives " 1" and err_int2 is 1, so this
                    ' Case runs; the "OK" line before it does not affect the parse.
                    Case 1
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unassigned number")
                        agrega_lb(datos, "Unassigned number - Módem 4")
                    Case 8
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Operator determined barring")
                        agrega_lb(datos, "Operator determined barring - Módem 4")
                    ' CMS code 10 shares its number with CME Case 10 but writes a different
                    ' message; since each block parses after its own prefix, a read that holds
                    ' both replies logs one row from each table.
                    Case 10
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Call bared")
                        agrega_lb(datos, "Call bared - Módem 4")
                    Case 21
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Short message transfer rejected")
                        agrega_lb(datos, "Short message transfer rejected - Módem 4")
                    Case 27
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Destination out of service")
                        agrega_lb(datos, "Destination out of service - Módem 4")
                    Case 28
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unindentified subscriber")
                        agrega_lb(datos, "Unindentified subscriber - Módem 4")
                    Case 29
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Facility rejected")
                        agrega_lb(datos, "Facility rejected - Módem 4")
                    Case 30
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unknown subscriber")
                        agrega_lb(datos, "Unknown subscriber - Módem 4")
                    Case 38
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Network out of order")
                        agrega_lb(datos, "Network out of order - Módem 4")
                    Case 41
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Temporary failure")
                        agrega_lb(datos, "Temporary failure - Módem 4")
                    Case 42
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Congestion")
                        agrega_lb(datos, "Congestion - Módem 4")
                    Case 47
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Recources unavailable")
                        agrega_lb(datos, "Recources unavailable - Módem 4")
                    Case 50
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Requested facility not subscribed")
                        agrega_lb(datos, "Requested facility not subscribed - Módem 4")
                    Case 69
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Requested facility not implemented")
                        agrega_lb(datos, "Requested facility not implemented - Módem 4")
                    Case 81
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid short message transfer reference value")
                        agrega_lb(datos, "Invalid short message transfer reference value - Módem 4")
                    Case 95
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid message unspecified")
                        agrega_lb(datos, "Invalid message unspecified - Módem 4")
                    Case 96
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid mandatory information")
                        agrega_lb(datos, "Invalid mandatory information - Módem 4")
                    Case 97
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Message type non existent or not implemented")
                        agrega_lb(datos, "Message type non existent or not implemented - Módem 4")
                    Case 98
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Message not compatible with short message protocol")
                        agrega_lb(datos, "Message not compatible with short message protocol - Módem 4")
                    Case 99
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Information element non-existent or not implemente")
                        agrega_lb(datos, "Information element non-existent or not implemente - Módem 4")
                    ' Code 111 is also in the CME table with another message; which table applies
                    ' is decided by the prefix found, not by the number.
                    Case 111
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Protocol error, unspecified")
                        agrega_lb(datos, "Protocol error, unspecified - Módem 4")
                    Case 127
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Internetworking , unspecified")
                        agrega_lb(datos, "Internetworking , unspecified - Módem 4")
                    Case 128
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Telematic internetworking not supported")
                        agrega_lb(datos, "Telematic internetworking not supported - Módem 4")
                    Case 129
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Short message type 0 not supported")
                        agrega_lb(datos, "Short message type 0 not supported - Módem 4")
                    Case 130
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Cannot replace short message")
                        agrega_lb(datos, "Cannot replace short message - Módem 4")
                    Case 143
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-PID error")
                        agrega_lb(datos, "Unspecified TP-PID error - Módem 4")
                    Case 144
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Data code scheme not supported")
                        agrega_lb(datos, "Data code scheme not supported - Módem 4")
                    Case 145
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Message class not supported")
                        agrega_lb(datos, "Message class not supported - Módem 4")
                    Case 159
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-DCS error")
                        agrega_lb(datos, "Unspecified TP-DCS error - Módem 4")
                    Case 160
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Command cannot be actioned")
                        agrega_lb(datos, "Command cannot be actioned - Módem 4")
                    Case 161
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Command unsupported")
                        agrega_lb(datos, "Command unsupported - Módem 4")
                    Case 175
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unspecified TP-Command error")
                        agrega_lb(datos, "Unspecified TP-Command error - Módem 4")
                    Case 176
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - TPDU not supported")
                        agrega_lb(datos, "TPDU not supported - Módem 4")
                    Case 192
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SC busy")
                        agrega_lb(datos, "SC busy - Módem 4")
                    Case 193
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - No SC subscription")
                        agrega_lb(datos, "No SC subscription - Módem 4")
                    Case 194
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SC System failure")
                        agrega_lb(datos, "SC System failure - Módem 4")
                    Case 195
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid SME address")
                        agrega_lb(datos, "Invalid SME address - Módem 4")
                    Case 196
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Destination SME barred")
                        agrega_lb(datos, "Destination SME barred - Módem 4")
                    Case 197
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SM Rejected-Duplicate SM")
                        agrega_lb(datos, "SM Rejected-Duplicate SM - Módem 4")
                    Case 198
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - TP-VPF not supported")
                        agrega_lb(datos, "TP-VPF not supported - Módem 4")
                    Case 199
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - TP-VP not supported")
                        agrega_lb(datos, "TP-VP not supported - Módem 4")
                    Case 208
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - D0 SIM SMS Storage full")
                        agrega_lb(datos, "D0 SIM SMS Storage full - Módem 4")
                    Case 209
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - No SMS Storage capability in SIM")
                        agrega_lb(datos, "No SMS Storage capability in SIM - Módem 4")
                    Case 210
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Error in MS")
                        agrega_lb(datos, "Error in MS - Módem 4")
                    Case 211
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Memory capacity exceeded")
                        agrega_lb(datos, "Memory capacity exceeded - Módem 4")
                    Case 212
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Sim application toolkit busy")
                        agrega_lb(datos, "Sim application toolkit busy - Módem 4")
                    Case 213
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM data download error")
                        agrega_lb(datos, "SIM data download error - Módem 4")
                    ' Codes 214 to 254 are not listed, so the table goes from 213 straight to 255.
                    Case 255
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unspecified error cause")
                        agrega_lb(datos, "Unspecified error cause - Módem 4")
                    ' Worked example: "+CMS ERROR: 300" yields " 300" after the colon, filling all
                    ' four characters of the Mid window, and matches here.
                    Case 300
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - ME Failure")
                        agrega_lb(datos, "ME Failure - Módem 4")
                    Case 301
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SMS service of ME reserved")
                        agrega_lb(datos, "SMS service of ME reserved - Módem 4")
                    Case 302
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Operation not allowed")
                        agrega_lb(datos, "Operation not allowed - Módem 4")
                    Case 303
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Operation not supported ")
                        agrega_lb(datos, "Operation not supported - Módem 4")
                    Case 304
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid PDU mode parameter")
                        agrega_lb(datos, "Invalid PDU mode parameter - Módem 4")
                    Case 305
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid Text mode parameter")
                        agrega_lb(datos, "Invalid Text mode parameter - Módem 4")
                    ' Several texts from here on repeat CME texts, such as 310 with CME 10 and 313
                    ' with CME 13; the "Red Celular" part of the history message marks them as CMS
                    ' rows.
                    Case 310
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM not inserted")
                        agrega_lb(datos, "SIM not inserted - Módem 4")
                    Case 311
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM PIN required")
                        agrega_lb(datos, "SIM PIN required - Módem 4")
                    Case 312
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - PH-SIM PIN required")
                        agrega_lb(datos, "PH-SIM PIN required - Módem 4")
                    Case 313
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM failure")
                        agrega_lb(datos, "SIM failure - Módem 4")
                    Case 314
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM busy")
                        agrega_lb(datos, "SIM busy - Módem 4")
                    Case 315
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM wrong")
                        agrega_lb(datos, "SIM wrong - Módem 4")
                    Case 316
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM PUK required")
                        agrega_lb(datos, "SIM PUK required - Módem 4")
                    Case 317
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM PIN2 required")
                        agrega_lb(datos, "SIM PIN2 required - Módem 4")
                    Case 318
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM PUK2 required")
                        agrega_lb(datos, "SIM PUK2 required - Módem 4")
                    Case 320
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Memory failure")
                        agrega_lb(datos, "Memory failure - Módem 4")
                    Case 321
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid memory index")
                        agrega_lb(datos, "Invalid memory index - Módem 4")
                    Case 322
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Memory full")
                        agrega_lb(datos, "Memory full - Módem 4")
                    Case 330
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - No network service")
                        agrega_lb(datos, "No network service - Módem 4")
                    ' Cases 330 and 331 write identical history messages and list labels, so those
                    ' rows do not show which of the two codes arrived; only the read text passed
                    ' to agrega_lb keeps the number.
                    Case 331
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - No network service")
                        agrega_lb(datos, "No network service - Módem 4")
                    Case 332
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Network timeout")
                        agrega_lb(datos, "Network timeout - Módem 4")
                    Case 340
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - No +CNMA expected")
                        agrega_lb(datos, "No +CNMA expected - Módem 4")
                    ' Case 500 starts another block: 500, then 512 to 522, then single codes up to
                    ' 538; gaps such as 501 to 511 have no Case.
                    Case 500
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unknown error")
                        agrega_lb(datos, "Unknown error - Módem 4")
                    Case 512
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - User abort")
                        agrega_lb(datos, "User abort - Módem 4")
                    Case 513
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Unable to store")
                        agrega_lb(datos, "Unable to store - Módem 4")
                    Case 514
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid Status")
                        agrega_lb(datos, "Invalid Status - Módem 4")
                    Case 515
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Device busy or Invalid Character in string")
                        agrega_lb(datos, "Device busy or Invalid Character in string - Módem 4")
                    Case 516
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid length")
                        agrega_lb(datos, "Invalid length - Módem 4")
                    Case 517
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid character in PDU")
                        agrega_lb(datos, "Invalid character in PDU - Módem 4")
                    Case 518
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid parameter")
                        agrega_lb(datos, "Invalid parameter - Módem 4")
                    Case 519
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid length or character")
                        agrega_lb(datos, "Invalid length or character - Módem 4")
                    Case 520
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid character in text")
                        agrega_lb(datos, "Invalid character in text - Módem 4")
                    Case 521
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Timer expired")
                        agrega_lb(datos, "Timer expired - Módem 4")
                    Case 522
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Operation temporary not allowed")
                        agrega_lb(datos, "Operation temporary not allowed - Módem 4")
                    Case 532
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - SIM not ready")
                        agrega_lb(datos, "SIM not ready - Módem 4")
                    Case 534
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Cell Broadcast error unknown")
                        agrega_lb(datos, "Cell Broadcast error unknown - Módem 4")
                    Case 535
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Protocol stack busy")
                        agrega_lb(datos, "Protocol stack busy - Módem 4")
                    ' Case 538 writes the same text as Case 518, "Invalid parameter", so those two
                    ' codes also look alike in history.
                    Case 538
                        carga_hst_db("Módem 4", Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now(), DateFormat.ShortTime), "Error - Red Celular - Invalid parameter")
                        agrega_lb(datos, "Invalid parameter - Módem 4")
                End Select

            End If

            ' Runs for every event that gets this far, after both error blocks: the trimmed read,
            ' empty or not, is listed under the plain label "Módem 4". A read that matched an
            ' error Case is therefore listed twice, once with the error label and once here.
            agrega_lb(datos, "Módem 4")

        Catch ex As Exception
            ' Only the exception message is listed, under the same "Módem 4" label as normal
            ' reads; this branch writes no history row and does not list the read text of the
            ' event.
            agrega_lb(ex.Message, "Módem 4")
        End Try

    End Sub
End Class
