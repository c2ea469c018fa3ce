Imports ADODB
Imports RemotePhoneService

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, not the UI thread, so everything
    ''' called from this handler runs on that thread. The +CME and +CMS checks are independent;
    ''' after both, the raw text is always listed.
    ''' </summary>
    Private Sub SerialPort2_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort2.DataReceived
        ' mensage2 is rebuilt on every event from resto2 plus the new read. After the split below
        ' it holds only complete lines, and every check and every agrega_lb call in this handler
        ' uses that one string. The only text kept from one event to the next is the unfinished
        ' tail, which goes back into resto2.
        Dim mensage2 As String
        ' val_err is assigned only inside the +CME block and read only there, so its value on
        ' reads without that prefix never matters. Inside the block it holds the parsed code that
        ' picks at most one branch of the ElseIf chain.
        Dim val_err As Integer
        ' pos_err is a 1-based character position inside mensage2. The Mid call adds 1 to it, so
        ' the code is read starting from the character right after the colon.
        Dim pos_err As Integer
        ' val_err2 and pos_err2 do for "+CMS ERROR:" what val_err and pos_err do for "+CME
        ' ERROR:". Keeping them separate lets both blocks run on the same read without one block
        ' overwriting the other's position or parsed code.
        Dim val_err2 As Integer
        Dim pos_err2 As Integer
        ' Every statement from the counter onward sits inside this Try, so no exception leaves the
        ' handler. The SerialPort goes on raising DataReceived for later data, and a failure in
        ' any step shows up only as the single list entry written by the Catch.
        Try

            ' Counts every DataReceived event, including empty reads and reads that fail further
            ' down. Events 1 to 100 only count; event 101 writes one row and sets the counter back
            ' to 0. The cycle then restarts, so one row is written per 101 events while nothing
            ' throws.
            contador2 = contador2 + 1
            ' The insert runs before ReadExisting, so on the event that crosses 100 the port is
            ' read only after the database call returns. The test is "greater than 100" rather
            ' than "equal to 101", and that is what keeps it true on each later event for as long
            ' as the insert keeps failing.
            If contador2 > 100 Then

                ' If this insert throws, the reset on the next lines is skipped and the Catch
                ' takes over. contador2 then stays above 100, so the next event tries the insert
                ' again. The text of this event is not read here and stays in the port's input
                ' buffer until a later ReadExisting.
                dbs.Execute("insert into sms_msj_2(cuenta)values('@')")

                ' Setting 0 instead of subtracting 101 drops the extra events counted while
                ' inserts were failing. For example, if the inserts at events 101 and 102 fail and
                ' the one at 103 succeeds, the counter restarts from 0 there. The next row then
                ' comes at event 204, not at 202.
                contador2 = 0
            End If

            ' ReadExisting returns only what is buffered when the event fires. One modem reply can
            ' therefore span several events, and one event can hold several replies: the text
            ' after the last line break, a reply not ended yet, waits in resto2 and is joined to
            ' the next read. Trim strips the surrounding CR/LF, so a read of only whitespace
            ' becomes an empty string, which still reaches the list entry at the end.
            mensage2 = resto2 & Me.SerialPort2.ReadExisting
            ' InStrRev gives the position of the last vbLf, and Mid keeps everything after it. For
            ' example, with resto2 empty and a read of "OK" & vbCrLf & "+CMS ERR", the last vbLf
            ' is character 4, so resto2 becomes "+CMS ERR". A read with no vbLf makes InStrRev
            ' return 0, and the whole text is carried. A read that ends in vbLf makes Mid start
            ' past the end, so resto2 becomes empty.
            resto2 = Mid(mensage2, InStrRev(mensage2, vbLf) + 1)
            ' Left takes the same number of characters, so these two lines split the text exactly
            ' at the last vbLf, with nothing lost or duplicated. In the example above, Left(…, 4)
            ' gives "OK" & vbCrLf and Trim leaves "OK". With no vbLf, Left(…, 0) gives an empty
            ' string. Line breaks inside the text are kept, so several replies stay together in
            ' one string.
            mensage2 = Strings.Left(mensage2, InStrRev(mensage2, vbLf)).Trim()
            ' Only text up to the last vbLf reaches this test, so a reply split across events is
            ' checked only once its line is complete. For example, "+CME ERR" in one read is
            ' carried, and "OR: 10" & vbCrLf in the next read completes it as "+CME ERROR: 10".
            ' InStr finds only the first occurrence, so if one read holds two +CME replies, only
            ' the first code reaches the chain.
            If InStr(mensage2, "+CME ERROR:") > 0 Then

                ' InStr is 1-based. The search for ":" starts at the prefix itself, so pos_err is the
                ' colon that ends "+CME ERROR:", not an earlier colon elsewhere in the read.
                pos_err = InStr(InStr(mensage2, "+CME ERROR:"), mensage2, ":")

                ' Val reads the leading number from at most four characters after the colon and
                ' skips spaces. For example, in "+CME ERROR: 772" the colon is character 11, so
                ' Mid(…, 12, 4) gives " 772" and Val gives 772. A code with more digits than fit
                ' in those four characters is cut short. Text with no leading digits, such as a
                ' worded error, gives 0 and therefore takes the code 0 branch below, which resets
                ' the modem twice. Val returns a Double, which is narrowed to Integer on
                ' assignment.
                val_err = Val(Mid(mensage2, pos_err + 1, 4))
                ' Only codes 0, 1, 13, 15, 22 and 30 call reset_modem; every other listed code is
                ' only recorded and listed. A code missing from this chain writes no history row
                ' and appears only through the raw list entry at the end.
                If val_err = 0 Then

                    ' Every branch follows this pattern: one history row, then one list entry. Now
                    ' is read once for the date and again for the time, so an error logged across
                    ' midnight can pair one day's date with the next day's time. The date is
                    ' yyyy-MM-dd and vbShortTime gives a 24-hour hh:mm, so rows from the same
                    ' minute carry the same time.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Phone failure")
                    ' The list gets the raw modem text with a readable label. The same raw text is
                    ' listed again at the end with only the modem name, so each recognised error
                    ' shows up twice.
                    agrega_lb(mensage2, "Phone failure - Módem 2")
                    ' Code 0 is the only code that calls reset_modem twice; the second call starts
                    ' as soon as the first returns.
                    Call reset_modem(2)
                    ' Both calls pass 2, as every reset_modem call in this handler does. The
                    ' handler does not go on until they return, so the +CMS check and the final
                    ' raw list entry for this read wait for both resets to finish.
                    Call reset_modem(2)


                ElseIf val_err = 1 Then
                    ' The branches that reset keep the same order as code 0: history row first,
                    ' then list entry, then reset. If reset_modem throws, the error is already
                    ' recorded. The Catch then lists the exception message, and the final raw
                    ' entry for this read is skipped.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - No connection to phone")
                    ' The first argument is all the complete text of the read, not just the error
                    ' line. An entry can therefore also carry replies such as "OK", or other lines
                    ' that arrived in the same read, next to the error.
                    agrega_lb(mensage2, "No connection to phone - Módem 2")
                    Call reset_modem(2)

                ElseIf val_err = 2 Then
                    ' From code 2 through code 7 the branches only record and list. No reset is
                    ' requested, and control goes straight on to the +CMS check.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error -Modem -  Phone adapter link reserved")
                    agrega_lb(mensage2, "Phone adapter link reserved - Módem 2")

                ElseIf val_err = 3 Then
                    ' Code 3 here and +CMS 302 give the same list label, "Operation not allowed -
                    ' Módem 2". In the list, only the raw text they carry tells them apart. Their
                    ' history rows differ in the "Modem" or "Red Celular" part of the text.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error -Modem -  Operation not allowed")
                    agrega_lb(mensage2, "Operation not allowed - Módem 2")

                ElseIf val_err = 4 Then
                    ' Code 4 shares its list label "Operation not supported - Módem 2" with +CMS
                    ' 303. As with code 3, the history text is where the two families stay
                    ' distinct.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem -  Operation not supported")
                    agrega_lb(mensage2, "Operation not supported - Módem 2")

                ElseIf val_err = 5 Then
                    ' The history row stores only the descriptive text. The numeric code itself is
                    ' kept nowhere except inside the raw mensage2 text passed to agrega_lb.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_SIM PIN required")
                    agrega_lb(mensage2, "PH_SIM PIN required - Módem 2")

                ElseIf val_err = 6 Then
                    ' The comparisons run in ascending order and stop at the first match, so each
                    ' code reaches at most one branch. A code such as 6 is first compared against
                    ' 0, 1, 2, 3, 4 and 5 before it matches here.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_FSIM PIN required")
                    agrega_lb(mensage2, "PH_FSIM PIN required - Módem 2")

                ElseIf val_err = 7 Then
                    ' Narrowing the Double from Val rounds rather than truncates. For example,
                    ' four characters such as " 6.6" give 6.6 from Val, and the Integer becomes 7,
                    ' which selects this branch.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH_FSIM PUK required")
                    agrega_lb(mensage2, "PH_FSIM PUK required - Módem 2")

                ElseIf val_err = 10 Then
                    ' Code 10 here and +CMS 310 share the label "SIM not inserted - Módem 2".
                    ' Neither branch resets, so in both cases the SIM condition is only reported.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM not inserted ")
                    agrega_lb(mensage2, "SIM not inserted - Módem 2")
                ElseIf val_err = 11 Then
                    ' Code 11, like codes 5, 12 and 17, reports a PIN- or PUK-type condition
                    ' without requesting a reset. The list label is the same one +CMS 311 uses.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PIN required")
                    agrega_lb(mensage2, "SIM PIN required - Módem 2")
                ElseIf val_err = 12 Then
                    ' Mid returns fewer characters when the text runs out. For example, with "+CME
                    ' ERROR: 12" at the very end of the trimmed text, Mid(…, 12, 4) gives " 12",
                    ' only three characters, and Val still gives 12.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PUK required ")
                    agrega_lb(mensage2, "SIM PUK required - Módem 2")
                ElseIf val_err = 13 Then
                    ' Code 13 is one of the reset codes, while +CMS 313 carries the same list
                    ' label "SIM failure - Módem 2" and does not reset. Two entries with this
                    ' label can therefore come with or without a reset, depending on which prefix
                    ' the modem sent.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM failure")
                    agrega_lb(mensage2, "SIM failure - Módem 2")
                    Call reset_modem(2)

                ElseIf val_err = 14 Then
                    ' Among the SIM codes 10 to 18, only 13 and 15 call reset_modem. Code 14,
                    ' between them, only records and lists.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM busy")
                    agrega_lb(mensage2, "SIM busy - Módem 2")
                ElseIf val_err = 15 Then
                    ' +CMS 315 has the same "SIM wrong" label and does not reset. The +CME and
                    ' +CMS handling of this condition therefore differs in the same way as for 13
                    ' and 313.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM wrong")
                    agrega_lb(mensage2, "SIM wrong - Módem 2")
                    Call reset_modem(2)

                ElseIf val_err = 16 Then
                    ' In this branch the history text is "Error - Modem - " followed by the list
                    ' label without its " - Módem 2" suffix. Changing the wording of a condition
                    ' means editing both strings.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Incorrect password")
                    agrega_lb(mensage2, "Incorrect password - Módem 2")
                ElseIf val_err = 17 Then
                    ' Code 17 and +CMS 317 share the label "SIM PIN2 required - Módem 2", and
                    ' neither resets.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PIN2 required ")
                    agrega_lb(mensage2, "SIM PIN2 required - Módem 2")
                ElseIf val_err = 18 Then
                    ' Code 18 pairs with +CMS 318 under the label "SIM PUK2 required - Módem 2".
                    ' It is the last SIM code before the chain moves to 20.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM PUK2 required")
                    agrega_lb(mensage2, "SIM PUK2 required - Módem 2")

                ElseIf val_err = 20 Then
                    ' Code 20 shares "Memory full - Módem 2" with +CMS 322. Neither resets, so a
                    ' full memory is only reported.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Memory full")
                    agrega_lb(mensage2, "Memory full - Módem 2")
                ElseIf val_err = 21 Then
                    ' From 20 the chain runs through 27 without a gap. Of these codes, only 22
                    ' calls reset_modem.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid index")
                    agrega_lb(mensage2, "Invalid index - Módem 2")
                ElseIf val_err = 22 Then
                    ' Code 22 is the only reset code between 20 and 27. The +CMS chain has no
                    ' branch for 22, so "+CMS ERROR: 22" gets no history row there.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Not found")
                    agrega_lb(mensage2, "Not found - Módem 2")
                    Call reset_modem(2)

                ElseIf val_err = 23 Then
                    ' Code 23 and +CMS 320 share "Memory failure - Módem 2", with no reset in
                    ' either block.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Memory failure")
                    agrega_lb(mensage2, "Memory failure - Módem 2")
                ElseIf val_err = 24 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Text string too long")
                    agrega_lb(mensage2, "Text string too long - Módem 2")
                ElseIf val_err = 25 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid characters in text string")
                    agrega_lb(mensage2, "Invalid characters in text string - Módem 2")
                ElseIf val_err = 26 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Dial string too long")
                    agrega_lb(mensage2, "Dial string too long - Módem 2")
                ElseIf val_err = 27 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid characters in dial string")
                    agrega_lb(mensage2, "Invalid characters in dial string - Módem 2")
                ElseIf val_err = 30 Then
                    ' Code 30 resets, while +CMS 330 and 331 carry the same "No network service -
                    ' Módem 2" label and only record.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - No network service")
                    agrega_lb(mensage2, "No network service - Módem 2")
                    Call reset_modem(2)

                ElseIf val_err = 31 Then
                    ' Code 31 and +CMS 332 share "Network timeout - Módem 2". Neither resets,
                    ' unlike code 30 just above.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network timeout")
                    agrega_lb(mensage2, "Network timeout - Módem 2")

                ElseIf val_err = 32 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network not allowed, emergency calls only")
                    agrega_lb(mensage2, "Network not allowed, emergency calls only - Módem 2")

                ElseIf val_err = 40 Then
                    ' Codes 40 through 48 run without a gap, and every one of them only records
                    ' and lists.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network personalization PIN required")
                    agrega_lb(mensage2, "Network personalization PIN required - Módem 2")
                ElseIf val_err = 41 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network personalization PUK required")
                    agrega_lb(mensage2, "Network personalization PUK required - Módem 2")
                ElseIf val_err = 42 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network subset personalization PIN required")
                    agrega_lb(mensage2, "Network subset personalization PIN required - Módem 2")
                ElseIf val_err = 43 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Network subset personalization PUK required")
                    agrega_lb(mensage2, "Network subset personalization PUK required - Módem 2")
                ElseIf val_err = 44 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service provider personalization PIN required")
                    agrega_lb(mensage2, "Service provider personalization PIN required - Módem 2")
                ElseIf val_err = 45 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service provider personalization PUK required")
                    agrega_lb(mensage2, "Service provider personalization PUK required - Módem 2")
                ElseIf val_err = 46 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Corporate personalization PIN required")
                    agrega_lb(mensage2, "Corporate personalization PIN required - Módem 2")
                ElseIf val_err = 47 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Corporate personalization PUK required")
                    agrega_lb(mensage2, "Corporate personalization PUK required - Módem 2")
                ElseIf val_err = 48 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PH-SIM PUK required")
                    agrega_lb(mensage2, "PH-SIM PUK required - Módem 2")

                ElseIf val_err = 100 Then
                    ' " 100" exactly fills the four characters Mid takes. Its label "Unknown error
                    ' - Módem 2" is the same one +CMS 500 uses.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Unknown error")
                    agrega_lb(mensage2, "Unknown error - Módem 2")
                ElseIf val_err = 103 Then
                    ' From 103 to 150 the branches only record and list. The numbers are not
                    ' consecutive, so codes between them, such as 104, fall through to no branch.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Illegal MS")
                    agrega_lb(mensage2, "Illegal MS - Módem 2")
                ElseIf val_err = 106 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Illegal ME")
                    agrega_lb(mensage2, "Illegal ME - Módem 2")
                ElseIf val_err = 107 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - GPRS services not allowed")
                    agrega_lb(mensage2, "GPRS services not allowed - Módem 2")
                ElseIf val_err = 111 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PLMN not allowed")
                    agrega_lb(mensage2, "PLMN not allowed - Módem 2")
                ElseIf val_err = 112 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Location area not allowed")
                    agrega_lb(mensage2, "Location area not allowed - Módem 2")
                ElseIf val_err = 113 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Roaming not allowed in this location area")
                    agrega_lb(mensage2, "Roaming not allowed in this location area - Módem 2")

                ElseIf val_err = 126 Then
                    ' Code 126 shares the label "Operation temporary not allowed - Módem 2" with
                    ' +CMS 522, and neither resets.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Operation temporary not allowed")
                    agrega_lb(mensage2, "Operation temporary not allowed - Módem 2")
                ElseIf val_err = 132 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service operation not supported")
                    agrega_lb(mensage2, "Service operation not supported - Módem 2")
                ElseIf val_err = 133 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Requested service option not subscribed")
                    agrega_lb(mensage2, "Requested service option not subscribed - Módem 2")
                ElseIf val_err = 134 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Service option temporary out of order")
                    agrega_lb(mensage2, "Service option temporary out of order - Módem 2")
                ElseIf val_err = 148 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Unspecified GPRS error")
                    agrega_lb(mensage2, "Unspecified GPRS error - Módem 2")
                ElseIf val_err = 149 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - PDP authentication failure")
                    agrega_lb(mensage2, "PDP authentication failure - Módem 2")
                ElseIf val_err = 150 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid mobile class")
                    agrega_lb(mensage2, "Invalid mobile class - Módem 2")

                ElseIf val_err = 256 Then
                    ' Codes 256 through 263 form a consecutive run of record-only branches. Each
                    ' is checked by its own equality test.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Operation temporarily not allowed")
                    agrega_lb(mensage2, "Operation temporarily not allowed - Módem 2")
                ElseIf val_err = 257 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Call barred")
                    agrega_lb(mensage2, "Call barred - Módem 2")
                ElseIf val_err = 258 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Phone is busy")
                    agrega_lb(mensage2, "Phone is busy - Módem 2")
                ElseIf val_err = 259 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - User abort")
                    ' Code 259 shares "User abort - Módem 2" with +CMS 512.
                    agrega_lb(mensage2, "User abort - Módem 2")
                ElseIf val_err = 260 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid dial string")
                    agrega_lb(mensage2, "Invalid dial string - Módem 2")
                ElseIf val_err = 261 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SS not executed")
                    agrega_lb(mensage2, "SS not executed - Módem 2")
                ElseIf val_err = 262 Then
                    ' Code 262 only records and lists, with no reset, unlike the SIM codes 13 and
                    ' 15.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM Blocked")
                    agrega_lb(mensage2, "SIM Blocked - Módem 2")
                ElseIf val_err = 263 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - Invalid block")
                    agrega_lb(mensage2, "Invalid block - Módem 2")

                ElseIf val_err = 772 Then
                    ' 772 is the highest +CME code handled; " 772" fills all four characters read
                    ' by the Mid call above.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Modem - SIM powered down")
                    ' Whichever branch ran, or none, control then moves on to the separate +CMS
                    ' test below.
                    agrega_lb(mensage2, "SIM powered down - Módem 2")

                End If

            End If

            ' This is a separate If rather than an ElseIf, so a read that holds both prefixes is
            ' handled by both blocks. pos_err2 is the colon that ends "+CMS ERROR:", so each block
            ' parses its own code.
            If InStr(mensage2, "+CMS ERROR:") > 0 Then

                ' As with +CME, the inner InStr finds the first "+CMS ERROR:" and the outer one
                ' finds its closing colon. For example, in "OK" & vbCrLf & "+CMS ERROR: 500", the
                ' prefix starts at character 5 and its colon is character 15. Mid(…, 16, 4) then
                ' gives " 500", and Val gives 500.
                pos_err2 = InStr(InStr(mensage2, "+CMS ERROR:"), mensage2, ":")

                ' The +CMS codes handled here go up to 538, three digits, so with the leading
                ' space they fit in the four characters Mid takes.
                val_err2 = Val(Mid(mensage2, pos_err2 + 1, 4))
                ' No +CMS code resets the modem; these branches only record and list. The history
                ' text says "Red Celular" here instead of "Modem", which keeps the two code
                ' families apart where their numbers overlap. For example, +CME 30 is logged as
                ' "No network service" and +CMS 30 as "Unknown subscriber".
                If val_err2 = 1 Then


                    ' A worded "+CMS ERROR:" reply gives val_err2 = 0, which matches no branch in
                    ' this chain, unlike the +CME chain, where 0 resets twice. When one read holds
                    ' both a +CME and a +CMS error, two history rows and two labelled entries are
                    ' written for it, one per block.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unassigned number")
                    agrega_lb(mensage2, "Unassigned number - Módem 2")

                ElseIf val_err2 = 8 Then
                    ' Each branch differs only in its fixed strings, and each test is a plain
                    ' equality. A new code can therefore be added as one more ElseIf with both
                    ' calls, and its position only changes how many comparisons run before it.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operator determined barring")
                    agrega_lb(mensage2, "Operator determined barring - Módem 2")
                ElseIf val_err2 = 10 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Call bared")
                    agrega_lb(mensage2, "Call bared - Módem 2")
                ElseIf val_err2 = 21 Then
                    ' The network-side codes from 1 up to 127 and the 300-and-up codes later in
                    ' this chain all follow the same record-and-list pattern.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Short message transfer rejected")
                    agrega_lb(mensage2, "Short message transfer rejected - Módem 2")
                ElseIf val_err2 = 27 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Destination out of service")
                    agrega_lb(mensage2, "Destination out of service - Módem 2")
                ElseIf val_err2 = 28 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unindentified subscriber ")
                    agrega_lb(mensage2, "Unindentified subscriber - Módem 2")
                ElseIf val_err2 = 29 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Facility rejected ")
                    agrega_lb(mensage2, "Facility rejected - Módem 2")
                ElseIf val_err2 = 30 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unknown subscriber")
                    agrega_lb(mensage2, "Unknown subscriber - Módem 2")
                ElseIf val_err2 = 38 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Network out of order")
                    agrega_lb(mensage2, "Network out of order - Módem 2")
                ElseIf val_err2 = 41 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Temporary failure")
                    agrega_lb(mensage2, "Temporary failure - Módem 2")
                ElseIf val_err2 = 42 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Congestion")
                    agrega_lb(mensage2, "Congestion - Módem 2")
                ElseIf val_err2 = 47 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Recources unavailable")
                    agrega_lb(mensage2, "Recources unavailable - Módem 2")
                ElseIf val_err2 = 50 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Requested facility not subscribed")
                    agrega_lb(mensage2, "Requested facility not subscribed - Módem 2")
                ElseIf val_err2 = 69 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Requested facility not implemented")
                    agrega_lb(mensage2, "Requested facility not implemented - Módem 2")

                ElseIf val_err2 = 81 Then
                    ' A two-digit code still parses when it ends the text. For example, "+CMS
                    ' ERROR: 81" at the end of mensage2 gives " 81" from Mid and 81 from Val.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid short message transfer reference value")
                    agrega_lb(mensage2, "Invalid short message transfer reference value - Módem 2")

                ElseIf val_err2 = 95 Then
                    ' Codes 95 to 99 form a consecutive run. Each writes a history row and a list
                    ' entry, and none resets.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid message unspecified")
                    agrega_lb(mensage2, "Invalid message unspecified - Módem 2")
                ElseIf val_err2 = 96 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid mandatory information")
                    agrega_lb(mensage2, "Invalid mandatory information - Módem 2")
                ElseIf val_err2 = 97 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message type non existent or not implemented")
                    agrega_lb(mensage2, "Message type non existent or not implemented - Módem 2")
                ElseIf val_err2 = 98 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message not compatible with short message protocol")
                    agrega_lb(mensage2, "Message not compatible with short message protocol - Módem 2")
                ElseIf val_err2 = 99 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Information element non-existent or not implemente")
                    agrega_lb(mensage2, "Information element non-existent or not implemente - Módem 2")

                ElseIf val_err2 = 111 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Protocol error, unspecified")
                    agrega_lb(mensage2, "Protocol error, unspecified - Módem 2")

                ElseIf val_err2 = 127 Then
                    ' Codes 127 to 130 run without a gap, and each one only records and lists.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Internetworking , unspecified")
                    agrega_lb(mensage2, "Internetworking , unspecified - Módem 2")
                ElseIf val_err2 = 128 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Telematic internetworking not supported")
                    agrega_lb(mensage2, "Telematic internetworking not supported - Módem 2")
                ElseIf val_err2 = 129 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Short message type 0 not supported")
                    agrega_lb(mensage2, "Short message type 0 not supported - Módem 2")
                ElseIf val_err2 = 130 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Cannot replace short message")
                    agrega_lb(mensage2, "Cannot replace short message - Módem 2")
                ElseIf val_err2 = 143 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-PID error")
                    agrega_lb(mensage2, "Unspecified TP-PID error - Módem 2")
                ElseIf val_err2 = 144 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Data code scheme not supported")
                    agrega_lb(mensage2, "Data code scheme not supported - Módem 2")
                ElseIf val_err2 = 145 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Message class not supported")
                    agrega_lb(mensage2, "Message class not supported - Módem 2")
                ElseIf val_err2 = 159 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-DCS error")
                    agrega_lb(mensage2, "Unspecified TP-DCS error - Módem 2")
                ElseIf val_err2 = 160 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Command cannot be actioned")
                    agrega_lb(mensage2, "Command cannot be actioned - Módem 2")
                ElseIf val_err2 = 161 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Command unsupported")
                    agrega_lb(mensage2, "Command unsupported - Módem 2")
                ElseIf val_err2 = 175 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified TP-Command error")
                    agrega_lb(mensage2, "Unspecified TP-Command error - Módem 2")
                ElseIf val_err2 = 176 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TPDU not supported")
                    agrega_lb(mensage2, "TPDU not supported - Módem 2")
                ElseIf val_err2 = 192 Then
                    ' Codes 192 through 199 form a consecutive run of record-only branches.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SC busy")
                    agrega_lb(mensage2, "SC busy - Módem 2")
                ElseIf val_err2 = 193 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No SC subscription")
                    agrega_lb(mensage2, "No SC subscription - Módem 2")
                ElseIf val_err2 = 194 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SC System failure")
                    agrega_lb(mensage2, "SC System failure - Módem 2")
                ElseIf val_err2 = 195 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid SME address")
                    agrega_lb(mensage2, "Invalid SME address - Módem 2")
                ElseIf val_err2 = 196 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Destination SME barred")
                    agrega_lb(mensage2, "Destination SME barred - Módem 2")
                ElseIf val_err2 = 197 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SM Rejected-Duplicate SM")
                    agrega_lb(mensage2, "SM Rejected-Duplicate SM - Módem 2")
                ElseIf val_err2 = 198 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TP-VPF not supported")
                    agrega_lb(mensage2, "TP-VPF not supported - Módem 2")
                ElseIf val_err2 = 199 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - TP-VP not supported")
                    agrega_lb(mensage2, "TP-VP not supported - Módem 2")

                ElseIf val_err2 = 208 Then
                    ' Codes 208 through 213 run without a gap, and each writes one history row and
                    ' one list entry.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - D0 SIM SMS Storage full")
                    agrega_lb(mensage2, "D0 SIM SMS Storage full - Módem 2")
                ElseIf val_err2 = 209 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No SMS Storage capability in SIM")
                    agrega_lb(mensage2, "No SMS Storage capability in SIM - Módem 2")
                ElseIf val_err2 = 210 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Error in MS")
                    agrega_lb(mensage2, "Error in MS - Módem 2")
                ElseIf val_err2 = 211 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory capacity exceeded")
                    agrega_lb(mensage2, "Memory capacity exceeded - Módem 2")
                ElseIf val_err2 = 212 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Sim application toolkit busy")
                    agrega_lb(mensage2, "Sim application toolkit busy - Módem 2")
                ElseIf val_err2 = 213 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM data download error")
                    agrega_lb(mensage2, "SIM data download error - Módem 2")

                ElseIf val_err2 = 255 Then
                    ' Code 255 is matched on its own; the next branch jumps to 300.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unspecified error cause")
                    agrega_lb(mensage2, "Unspecified error cause - Módem 2")

                ElseIf val_err2 = 300 Then
                    ' +CME 0 resets the modem twice, while +CMS 300 only writes a history row and
                    ' a list entry.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - ME Failure")
                    agrega_lb(mensage2, "ME Failure - Módem 2")
                ElseIf val_err2 = 301 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SMS service of ME reserved")
                    agrega_lb(mensage2, "SMS service of ME reserved - Módem 2")
                ElseIf val_err2 = 302 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation not allowed")
                    agrega_lb(mensage2, "Operation not allowed - Módem 2")
                ElseIf val_err2 = 303 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation not supported")
                    agrega_lb(mensage2, "Operation not supported - Módem 2")
                ElseIf val_err2 = 304 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid PDU mode parameter")
                    agrega_lb(mensage2, "Invalid PDU mode parameter - Módem 2")
                ElseIf val_err2 = 305 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid Text mode parameter")
                    agrega_lb(mensage2, "Invalid Text mode parameter - Módem 2")
                ElseIf val_err2 = 310 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM not inserted")
                    agrega_lb(mensage2, "SIM not inserted - Módem 2")
                ElseIf val_err2 = 311 Then
                    ' Code 311 shares "SIM PIN required - Módem 2" with +CME 11, and neither
                    ' resets.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PIN required")
                    agrega_lb(mensage2, "SIM PIN required - Módem 2")
                ElseIf val_err2 = 312 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - PH-SIM PIN required")
                    agrega_lb(mensage2, "PH-SIM PIN required - Módem 2")
                ElseIf val_err2 = 313 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM failure")
                    agrega_lb(mensage2, "SIM failure - Módem 2")
                ElseIf val_err2 = 314 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM busy")
                    agrega_lb(mensage2, "SIM busy - Módem 2")
                ElseIf val_err2 = 315 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM wrong")
                    agrega_lb(mensage2, "SIM wrong - Módem 2")
                ElseIf val_err2 = 316 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PUK required")
                    agrega_lb(mensage2, "SIM PUK required - Módem 2")
                ElseIf val_err2 = 317 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PIN2 required")
                    agrega_lb(mensage2, "SIM PIN2 required - Módem 2")
                ElseIf val_err2 = 318 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM PUK2 required")
                    agrega_lb(mensage2, "SIM PUK2 required - Módem 2")
                ElseIf val_err2 = 320 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory failure")
                    agrega_lb(mensage2, "Memory failure - Módem 2")
                ElseIf val_err2 = 321 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid memory index")
                    agrega_lb(mensage2, "Invalid memory index - Módem 2")
                ElseIf val_err2 = 322 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Memory full")
                    agrega_lb(mensage2, "Memory full - Módem 2")
                ElseIf val_err2 = 330 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No network service")
                    agrega_lb(mensage2, "No network service - Módem 2")
                ElseIf val_err2 = 331 Then
                    ' Code 331 writes the same history text and list label as 330. Only the raw
                    ' text in the list shows which of the two codes arrived.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No network service")
                    agrega_lb(mensage2, "No network service - Módem 2")
                ElseIf val_err2 = 332 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Network timeout")
                    agrega_lb(mensage2, "Network timeout - Módem 2")
                ElseIf val_err2 = 340 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - No +CNMA expected")
                    agrega_lb(mensage2, "No +CNMA expected - Módem 2")
                ElseIf val_err2 = 500 Then
                    ' " 500" fills all four characters Mid takes. The list label is the same
                    ' "Unknown error - Módem 2" used for +CME 100.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unknown error")
                    agrega_lb(mensage2, "Unknown error - Módem 2")

                ElseIf val_err2 = 512 Then
                    ' Codes 512 through 522 run without a gap, all record-only. The label for 512
                    ' is the same as +CME 259's.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - User abort")
                    agrega_lb(mensage2, "User abort - Módem 2")
                ElseIf val_err2 = 513 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Unable to store")
                    agrega_lb(mensage2, "Unable to store - Módem 2")
                ElseIf val_err2 = 514 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid Status")
                    agrega_lb(mensage2, "Invalid Status - Módem 2")
                ElseIf val_err2 = 515 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Device busy or Invalid Character in string")
                    agrega_lb(mensage2, "Device busy or Invalid Character in string - Módem 2")
                ElseIf val_err2 = 516 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid length")
                    agrega_lb(mensage2, "Invalid length - Módem 2")
                ElseIf val_err2 = 517 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid character in PDU")
                    agrega_lb(mensage2, "Invalid character in PDU - Módem 2")
                ElseIf val_err2 = 518 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid parameter")
                    agrega_lb(mensage2, "Invalid parameter - Módem 2")
                ElseIf val_err2 = 519 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid length or character")
                    agrega_lb(mensage2, "Invalid length or character - Módem 2")
                ElseIf val_err2 = 520 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid character in text")
                    agrega_lb(mensage2, "Invalid character in text - Módem 2")
                ElseIf val_err2 = 521 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Timer expired")
                    agrega_lb(mensage2, "Timer expired - Módem 2")
                ElseIf val_err2 = 522 Then
                    ' Code 522 shares "Operation temporary not allowed - Módem 2" with +CME 126.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Operation temporary not allowed")
                    agrega_lb(mensage2, "Operation temporary not allowed - Módem 2")
                ElseIf val_err2 = 532 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - SIM not ready")
                    agrega_lb(mensage2, "SIM not ready - Módem 2")
                ElseIf val_err2 = 534 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Cell Broadcast error unknown")
                    agrega_lb(mensage2, "Cell Broadcast error unknown - Módem 2")

                ElseIf val_err2 = 535 Then
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Protocol stack busy")
                    agrega_lb(mensage2, "Protocol stack busy - Módem 2")
                ElseIf val_err2 = 538 Then
                    ' Code 538 is the last branch of the chain. Its history text and label are the
                    ' same as those for 518, so only the raw list text separates them. After this
                    ' chain ends, the raw entry with just the modem name is listed for the read.
                    carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, vbShortTime), "Error - Red Celular - Invalid parameter")
                    agrega_lb(mensage2, "Invalid parameter - Módem 2")

                End If

            End If

            ' Runs for every read that gets this far, whether or not it held an error, including
            ' reads that are empty after Trim.
            agrega_lb(mensage2, "Módem 2")


        Catch ex As Exception

            ' Any exception from the counter insert, the port read, or the history and list calls
            ' ends the handler here. The remaining steps for this read are skipped, no history row
            ' is written, and contador2 keeps the increment made at the start. Only the exception
            ' message is listed.
            agrega_lb(ex.Message, "Módem 2")

        End Try
    End Sub


End Class
