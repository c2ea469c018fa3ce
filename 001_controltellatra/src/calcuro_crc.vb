' Computes a 16-bit table-driven checksum over the ASCII bytes of a string, through two public
' entry points. crc16str encodes the text with ASCIIEncoding and passes the bytes to obtener_crc,
' which returns only the final 16-bit register. crc16str_ixdalin does the same encoding but calls
' obtener_crc_ixdalin, which runs the identical byte loop and returns a three-element Integer
' array holding the checksum and the byte count. Each private worker builds its own local lookup
' table on every call and no module-level state is shared, so calls need no particular order and
' cannot affect one another. Both workers catch any exception, clear Err and end without a Return,
' so a failure reaches the caller as Nothing.
Option Explicit On
Module calcuro_crc
    'Datos:     matriz con datos en formato Byte o Array de Byte que se incluyen en el cálculo del CRC.
    'Resultado: Entero que representa el CRC de 16 bits con los bytes incluidos en el array "Datos".    
    Private Function obtener_crc(ByVal datos)
        ' Everything, including the table fill, runs inside this Try. Because datos is untyped and
        ' reached through late binding, passing something that has no length or index raises an
        ' error here that is caught below, and the caller gets Nothing instead of a number.
        Try
            ' Tabla CRC_TABLA para los valores precalculados del registro de 16 bits
            Dim CRC_TABLA(255) As UShort
            ' The loop reads this table by the register's low byte, so every entry must stay at
            ' its own index. This table and the one in obtener_crc_ixdalin must stay identical,
            ' or the two functions give different checksums for the same text.
            CRC_TABLA(0) = &H0
            ' Each entry is the value XORed into the shifted register when the low byte of
            ' (register Xor data byte) equals its index. For example, a single byte &H01 from a
            ' zero register selects index 1 and leaves exactly &HC0C1.
            CRC_TABLA(1) = &HC0C1
            CRC_TABLA(2) = &HC181
            CRC_TABLA(3) = &H140
            CRC_TABLA(4) = &HC301
            CRC_TABLA(5) = &H3C0
            CRC_TABLA(6) = &H280
            CRC_TABLA(7) = &HC241
            CRC_TABLA(8) = &HC601
            CRC_TABLA(9) = &H6C0
            CRC_TABLA(10) = &H780
            CRC_TABLA(11) = &HC741
            CRC_TABLA(12) = &H500
            CRC_TABLA(13) = &HC5C1
            CRC_TABLA(14) = &HC481
            CRC_TABLA(15) = &H440
            CRC_TABLA(16) = &HCC01
            CRC_TABLA(17) = &HCC0
            CRC_TABLA(18) = &HD80
            CRC_TABLA(19) = &HCD41
            CRC_TABLA(20) = &HF00
            CRC_TABLA(21) = &HCFC1
            CRC_TABLA(22) = &HCE81
            CRC_TABLA(23) = &HE40
            CRC_TABLA(24) = &HA00
            CRC_TABLA(25) = &HCAC1
            CRC_TABLA(26) = &HCB81
            CRC_TABLA(27) = &HB40
            CRC_TABLA(28) = &HC901
            CRC_TABLA(29) = &H9C0
            CRC_TABLA(30) = &H880
            CRC_TABLA(31) = &HC841
            CRC_TABLA(32) = &HD801
            CRC_TABLA(33) = &H18C0
            CRC_TABLA(34) = &H1980
            CRC_TABLA(35) = &HD941
            CRC_TABLA(36) = &H1B00
            CRC_TABLA(37) = &HDBC1
            CRC_TABLA(38) = &HDA81
            CRC_TABLA(39) = &H1A40
            CRC_TABLA(40) = &H1E00
            CRC_TABLA(41) = &HDEC1
            CRC_TABLA(42) = &HDF81
            CRC_TABLA(43) = &H1F40
            CRC_TABLA(44) = &HDD01
            CRC_TABLA(45) = &H1DC0
            CRC_TABLA(46) = &H1C80
            CRC_TABLA(47) = &HDC41
            CRC_TABLA(48) = &H1400
            CRC_TABLA(49) = &HD4C1
            CRC_TABLA(50) = &HD581
            CRC_TABLA(51) = &H1540
            CRC_TABLA(52) = &HD701
            CRC_TABLA(53) = &H17C0
            CRC_TABLA(54) = &H1680
            CRC_TABLA(55) = &HD641
            CRC_TABLA(56) = &HD201
            CRC_TABLA(57) = &H12C0
            CRC_TABLA(58) = &H1380
            CRC_TABLA(59) = &HD341
            CRC_TABLA(60) = &H1100
            CRC_TABLA(61) = &HD1C1
            CRC_TABLA(62) = &HD081
            CRC_TABLA(63) = &H1040
            CRC_TABLA(64) = &HF001
            CRC_TABLA(65) = &H30C0
            CRC_TABLA(66) = &H3180
            CRC_TABLA(67) = &HF141
            CRC_TABLA(68) = &H3300
            CRC_TABLA(69) = &HF3C1
            CRC_TABLA(70) = &HF281
            CRC_TABLA(71) = &H3240
            CRC_TABLA(72) = &H3600
            CRC_TABLA(73) = &HF6C1
            CRC_TABLA(74) = &HF781
            CRC_TABLA(75) = &H3740
            CRC_TABLA(76) = &HF501
            CRC_TABLA(77) = &H35C0
            CRC_TABLA(78) = &H3480
            CRC_TABLA(79) = &HF441
            CRC_TABLA(80) = &H3C00
            CRC_TABLA(81) = &HFCC1
            CRC_TABLA(82) = &HFD81
            CRC_TABLA(83) = &H3D40
            CRC_TABLA(84) = &HFF01
            CRC_TABLA(85) = &H3FC0
            CRC_TABLA(86) = &H3E80
            CRC_TABLA(87) = &HFE41
            CRC_TABLA(88) = &HFA01
            CRC_TABLA(89) = &H3AC0
            CRC_TABLA(90) = &H3B80
            CRC_TABLA(91) = &HFB41
            CRC_TABLA(92) = &H3900
            CRC_TABLA(93) = &HF9C1
            CRC_TABLA(94) = &HF881
            CRC_TABLA(95) = &H3840
            CRC_TABLA(96) = &H2800
            CRC_TABLA(97) = &HE8C1
            CRC_TABLA(98) = &HE981
            CRC_TABLA(99) = &H2940
            CRC_TABLA(100) = &HEB01
            CRC_TABLA(101) = &H2BC0
            CRC_TABLA(102) = &H2A80
            CRC_TABLA(103) = &HEA41
            CRC_TABLA(104) = &HEE01
            CRC_TABLA(105) = &H2EC0
            CRC_TABLA(106) = &H2F80
            CRC_TABLA(107) = &HEF41
            CRC_TABLA(108) = &H2D00
            CRC_TABLA(109) = &HEDC1
            CRC_TABLA(110) = &HEC81
            CRC_TABLA(111) = &H2C40
            CRC_TABLA(112) = &HE401
            CRC_TABLA(113) = &H24C0
            CRC_TABLA(114) = &H2580
            CRC_TABLA(115) = &HE541
            CRC_TABLA(116) = &H2700
            CRC_TABLA(117) = &HE7C1
            CRC_TABLA(118) = &HE681
            CRC_TABLA(119) = &H2640
            CRC_TABLA(120) = &H2200
            CRC_TABLA(121) = &HE2C1
            CRC_TABLA(122) = &HE381
            CRC_TABLA(123) = &H2340
            CRC_TABLA(124) = &HE101
            CRC_TABLA(125) = &H21C0
            CRC_TABLA(126) = &H2080
            CRC_TABLA(127) = &HE041
            CRC_TABLA(128) = &HA001
            CRC_TABLA(129) = &H60C0
            CRC_TABLA(130) = &H6180
            CRC_TABLA(131) = &HA141
            CRC_TABLA(132) = &H6300
            CRC_TABLA(133) = &HA3C1
            CRC_TABLA(134) = &HA281
            CRC_TABLA(135) = &H6240
            CRC_TABLA(136) = &H6600
            CRC_TABLA(137) = &HA6C1
            CRC_TABLA(138) = &HA781
            CRC_TABLA(139) = &H6740
            CRC_TABLA(140) = &HA501
            CRC_TABLA(141) = &H65C0
            CRC_TABLA(142) = &H6480
            CRC_TABLA(143) = &HA441
            CRC_TABLA(144) = &H6C00
            CRC_TABLA(145) = &HACC1
            CRC_TABLA(146) = &HAD81
            CRC_TABLA(147) = &H6D40
            CRC_TABLA(148) = &HAF01
            CRC_TABLA(149) = &H6FC0
            CRC_TABLA(150) = &H6E80
            CRC_TABLA(151) = &HAE41
            CRC_TABLA(152) = &HAA01
            CRC_TABLA(153) = &H6AC0
            CRC_TABLA(154) = &H6B80
            CRC_TABLA(155) = &HAB41
            CRC_TABLA(156) = &H6900
            CRC_TABLA(157) = &HA9C1
            CRC_TABLA(158) = &HA881
            CRC_TABLA(159) = &H6840
            CRC_TABLA(160) = &H7800
            CRC_TABLA(161) = &HB8C1
            CRC_TABLA(162) = &HB981
            CRC_TABLA(163) = &H7940
            CRC_TABLA(164) = &HBB01
            CRC_TABLA(165) = &H7BC0
            CRC_TABLA(166) = &H7A80
            CRC_TABLA(167) = &HBA41
            CRC_TABLA(168) = &HBE01
            CRC_TABLA(169) = &H7EC0
            CRC_TABLA(170) = &H7F80
            CRC_TABLA(171) = &HBF41
            CRC_TABLA(172) = &H7D00
            CRC_TABLA(173) = &HBDC1
            CRC_TABLA(174) = &HBC81
            CRC_TABLA(175) = &H7C40
            CRC_TABLA(176) = &HB401
            CRC_TABLA(177) = &H74C0
            CRC_TABLA(178) = &H7580
            CRC_TABLA(179) = &HB541
            CRC_TABLA(180) = &H7700
            CRC_TABLA(181) = &HB7C1
            CRC_TABLA(182) = &HB681
            CRC_TABLA(183) = &H7640
            CRC_TABLA(184) = &H7200
            CRC_TABLA(185) = &HB2C1
            CRC_TABLA(186) = &HB381
            CRC_TABLA(187) = &H7340
            CRC_TABLA(188) = &HB101
            CRC_TABLA(189) = &H71C0
            CRC_TABLA(190) = &H7080
            CRC_TABLA(191) = &HB041
            CRC_TABLA(192) = &H5000
            CRC_TABLA(193) = &H90C1
            CRC_TABLA(194) = &H9181
            CRC_TABLA(195) = &H5140
            CRC_TABLA(196) = &H9301
            CRC_TABLA(197) = &H53C0
            CRC_TABLA(198) = &H5280
            CRC_TABLA(199) = &H9241
            CRC_TABLA(200) = &H9601
            CRC_TABLA(201) = &H56C0
            CRC_TABLA(202) = &H5780
            CRC_TABLA(203) = &H9741
            CRC_TABLA(204) = &H5500
            CRC_TABLA(205) = &H95C1
            CRC_TABLA(206) = &H9481
            CRC_TABLA(207) = &H5440
            CRC_TABLA(208) = &H9C01
            CRC_TABLA(209) = &H5CC0
            CRC_TABLA(210) = &H5D80
            CRC_TABLA(211) = &H9D41
            CRC_TABLA(212) = &H5F00
            CRC_TABLA(213) = &H9FC1
            CRC_TABLA(214) = &H9E81
            CRC_TABLA(215) = &H5E40
            CRC_TABLA(216) = &H5A00
            CRC_TABLA(217) = &H9AC1
            CRC_TABLA(218) = &H9B81
            CRC_TABLA(219) = &H5B40
            CRC_TABLA(220) = &H9901
            CRC_TABLA(221) = &H59C0
            CRC_TABLA(222) = &H5880
            CRC_TABLA(223) = &H9841
            CRC_TABLA(224) = &H8801
            CRC_TABLA(225) = &H48C0
            CRC_TABLA(226) = &H4980
            CRC_TABLA(227) = &H8941
            CRC_TABLA(228) = &H4B00
            CRC_TABLA(229) = &H8BC1
            CRC_TABLA(230) = &H8A81
            CRC_TABLA(231) = &H4A40
            CRC_TABLA(232) = &H4E00
            CRC_TABLA(233) = &H8EC1
            CRC_TABLA(234) = &H8F81
            CRC_TABLA(235) = &H4F40
            CRC_TABLA(236) = &H8D01
            CRC_TABLA(237) = &H4DC0
            CRC_TABLA(238) = &H4C80
            CRC_TABLA(239) = &H8C41
            CRC_TABLA(240) = &H4400
            CRC_TABLA(241) = &H84C1
            CRC_TABLA(242) = &H8581
            CRC_TABLA(243) = &H4540
            CRC_TABLA(244) = &H8701
            CRC_TABLA(245) = &H47C0
            CRC_TABLA(246) = &H4680
            CRC_TABLA(247) = &H8641
            CRC_TABLA(248) = &H8201
            CRC_TABLA(249) = &H42C0
            CRC_TABLA(250) = &H4380
            CRC_TABLA(251) = &H8341
            CRC_TABLA(252) = &H4100
            CRC_TABLA(253) = &H81C1
            CRC_TABLA(254) = &H8081
            ' All indices from 0 to 255 are filled, and the loop masks its index with &HFF, so no
            ' lookup can fall outside this array.
            CRC_TABLA(255) = &H4040

            ' Comprobar que Datos
            If IsNothing(datos) Then Return 0

            'Inicializar valor de REG_CRC a 0
            Dim REG_CRC As UShort
            ' Starting from zero means an empty array leaves the register at 0. Each step keeps it
            ' within 16 bits, since the shift leaves at most &HFF and every entry is a UShort.
            REG_CRC = &H0

            'Variables de uso
            Dim a As Integer

            ''Recorrer los elementos del array datos
            For a = 0 To datos.length - 1
                '' Compruebe el byte ms bajo y determine la componente
                REG_CRC = (REG_CRC >> &H8) Xor CRC_TABLA((REG_CRC Xor datos(a)) And &HFF)
            Next a

            ' Worked trace for "AB" (bytes &H41 and &H42). The first pass selects entry &H41 and
            ' leaves &H30C0. The second selects (&HC0 Xor &H42) = &H82 = 130, giving &H30 Xor
            ' &H6180 = &H61B0. That value is returned boxed as UShort, because the function
            ' declares no return type; the Nothing check above instead returns a boxed Integer 0.
            Return REG_CRC
        Catch ex As Exception
            ' After Err is cleared, execution reaches End Function with no Return, so the untyped
            ' result is Nothing. crc16str passes that on unchanged.
            Err.Clear()
        End Try
    End Function

    '
    '
    ' FUNCIONES AUXILIARES  ------------------------------------------------------
    '
    '
    'Convierte una cadena de caracteres en CRC16
    Public Function crc16str(ByVal Str As String)
        ' ASCIIEncoding writes one byte per character and turns every character above &H7F into
        ' the byte for '?'. Texts that differ only in such characters, for example accented
        ' letters, therefore get the same checksum.
        Dim CharsUni As New System.Text.ASCIIEncoding
        ' Assigning to the function name sets the untyped return value. crc16str("A") selects
        ' entry &H41 and returns &H30C0 (12480), and an empty string returns 0. A Nothing string
        ' makes GetBytes throw ArgumentNullException here, outside any Try, so that exception
        ' reaches the caller.
        crc16str = obtener_crc(CharsUni.GetBytes(Str))

    End Function
    ' metodo de planta de ixdalin 
    Public Function crc16str_ixdalin(ByVal Str) As Array
        ' Str is untyped in this function, so the GetBytes call is bound at run time against
        ' whatever value is passed. For a String the bytes match those crc16str produces, so both
        ' entry points checksum the same text identically.
        Dim CharsUni As New System.Text.ASCIIEncoding

        ' The caller receives the three-element array from obtener_crc_ixdalin, or Nothing if that
        ' function caught an exception.
        crc16str_ixdalin = obtener_crc_ixdalin(CharsUni.GetBytes(Str))
    End Function
    ''' <summary>
    ''' Runs the same byte loop as obtener_crc but reports its result as an Integer array rather
    ''' than a single value. Index 0 holds the checksum, index 1 the number of bytes processed, and
    ''' index 2 keeps its default 0.
    ''' </summary>
    Private Function obtener_crc_ixdalin(ByVal datos) As Array
        ' An upper bound of 2 gives three elements (0, 1 and 2), all starting at 0. The array is
        ' declared before the Try, and only the first two elements are written below.
        Dim resultado(2) As Integer
        ' As in obtener_crc, any exception is caught and the function ends without a Return. The
        ' caller then receives Nothing, not this array.
        Try
            ' A local table rebuilt on every call. The loop below indexes it from 0 to 255 using
            ' the masked low byte of register Xor data byte.
            Dim CRC_TABLA(255) As UShort
            CRC_TABLA(0) = &H0
            CRC_TABLA(1) = &HC0C1
            CRC_TABLA(2) = &HC181
            CRC_TABLA(3) = &H140
            CRC_TABLA(4) = &HC301
            CRC_TABLA(5) = &H3C0
            CRC_TABLA(6) = &H280
            CRC_TABLA(7) = &HC241
            CRC_TABLA(8) = &HC601
            CRC_TABLA(9) = &H6C0
            CRC_TABLA(10) = &H780
            CRC_TABLA(11) = &HC741
            CRC_TABLA(12) = &H500
            CRC_TABLA(13) = &HC5C1
            CRC_TABLA(14) = &HC481
            CRC_TABLA(15) = &H440
            CRC_TABLA(16) = &HCC01
            CRC_TABLA(17) = &HCC0
            CRC_TABLA(18) = &HD80
            CRC_TABLA(19) = &HCD41
            CRC_TABLA(20) = &HF00
            CRC_TABLA(21) = &HCFC1
            CRC_TABLA(22) = &HCE81
            CRC_TABLA(23) = &HE40
            CRC_TABLA(24) = &HA00
            CRC_TABLA(25) = &HCAC1
            CRC_TABLA(26) = &HCB81
            CRC_TABLA(27) = &HB40
            CRC_TABLA(28) = &HC901
            CRC_TABLA(29) = &H9C0
            CRC_TABLA(30) = &H880
            CRC_TABLA(31) = &HC841
            CRC_TABLA(32) = &HD801
            CRC_TABLA(33) = &H18C0
            CRC_TABLA(34) = &H1980
            CRC_TABLA(35) = &HD941
            CRC_TABLA(36) = &H1B00
            CRC_TABLA(37) = &HDBC1
            CRC_TABLA(38) = &HDA81
            CRC_TABLA(39) = &H1A40
            CRC_TABLA(40) = &H1E00
            CRC_TABLA(41) = &HDEC1
            CRC_TABLA(42) = &HDF81
            CRC_TABLA(43) = &H1F40
            CRC_TABLA(44) = &HDD01
            CRC_TABLA(45) = &H1DC0
            CRC_TABLA(46) = &H1C80
            CRC_TABLA(47) = &HDC41
            CRC_TABLA(48) = &H1400
            CRC_TABLA(49) = &HD4C1
            CRC_TABLA(50) = &HD581
            CRC_TABLA(51) = &H1540
            CRC_TABLA(52) = &HD701
            CRC_TABLA(53) = &H17C0
            CRC_TABLA(54) = &H1680
            CRC_TABLA(55) = &HD641
            CRC_TABLA(56) = &HD201
            CRC_TABLA(57) = &H12C0
            CRC_TABLA(58) = &H1380
            CRC_TABLA(59) = &HD341
            CRC_TABLA(60) = &H1100
            CRC_TABLA(61) = &HD1C1
            CRC_TABLA(62) = &HD081
            CRC_TABLA(63) = &H1040
            CRC_TABLA(64) = &HF001
            CRC_TABLA(65) = &H30C0
            CRC_TABLA(66) = &H3180
            CRC_TABLA(67) = &HF141
            CRC_TABLA(68) = &H3300
            CRC_TABLA(69) = &HF3C1
            CRC_TABLA(70) = &HF281
            CRC_TABLA(71) = &H3240
            CRC_TABLA(72) = &H3600
            CRC_TABLA(73) = &HF6C1
            CRC_TABLA(74) = &HF781
            CRC_TABLA(75) = &H3740
            CRC_TABLA(76) = &HF501
            CRC_TABLA(77) = &H35C0
            CRC_TABLA(78) = &H3480
            CRC_TABLA(79) = &HF441
            CRC_TABLA(80) = &H3C00
            CRC_TABLA(81) = &HFCC1
            CRC_TABLA(82) = &HFD81
            CRC_TABLA(83) = &H3D40
            CRC_TABLA(84) = &HFF01
            CRC_TABLA(85) = &H3FC0
            CRC_TABLA(86) = &H3E80
            CRC_TABLA(87) = &HFE41
            CRC_TABLA(88) = &HFA01
            CRC_TABLA(89) = &H3AC0
            CRC_TABLA(90) = &H3B80
            CRC_TABLA(91) = &HFB41
            CRC_TABLA(92) = &H3900
            CRC_TABLA(93) = &HF9C1
            CRC_TABLA(94) = &HF881
            CRC_TABLA(95) = &H3840
            CRC_TABLA(96) = &H2800
            CRC_TABLA(97) = &HE8C1
            CRC_TABLA(98) = &HE981
            CRC_TABLA(99) = &H2940
            CRC_TABLA(100) = &HEB01
            CRC_TABLA(101) = &H2BC0
            CRC_TABLA(102) = &H2A80
            CRC_TABLA(103) = &HEA41
            CRC_TABLA(104) = &HEE01
            CRC_TABLA(105) = &H2EC0
            CRC_TABLA(106) = &H2F80
            CRC_TABLA(107) = &HEF41
            CRC_TABLA(108) = &H2D00
            CRC_TABLA(109) = &HEDC1
            CRC_TABLA(110) = &HEC81
            CRC_TABLA(111) = &H2C40
            CRC_TABLA(112) = &HE401
            CRC_TABLA(113) = &H24C0
            CRC_TABLA(114) = &H2580
            CRC_TABLA(115) = &HE541
            CRC_TABLA(116) = &H2700
            CRC_TABLA(117) = &HE7C1
            CRC_TABLA(118) = &HE681
            CRC_TABLA(119) = &H2640
            CRC_TABLA(120) = &H2200
            CRC_TABLA(121) = &HE2C1
            CRC_TABLA(122) = &HE381
            CRC_TABLA(123) = &H2340
            CRC_TABLA(124) = &HE101
            CRC_TABLA(125) = &H21C0
            CRC_TABLA(126) = &H2080
            CRC_TABLA(127) = &HE041
            CRC_TABLA(128) = &HA001
            CRC_TABLA(129) = &H60C0
            CRC_TABLA(130) = &H6180
            CRC_TABLA(131) = &HA141
            CRC_TABLA(132) = &H6300
            CRC_TABLA(133) = &HA3C1
            CRC_TABLA(134) = &HA281
            CRC_TABLA(135) = &H6240
            CRC_TABLA(136) = &H6600
            CRC_TABLA(137) = &HA6C1
            CRC_TABLA(138) = &HA781
            CRC_TABLA(139) = &H6740
            CRC_TABLA(140) = &HA501
            CRC_TABLA(141) = &H65C0
            CRC_TABLA(142) = &H6480
            CRC_TABLA(143) = &HA441
            CRC_TABLA(144) = &H6C00
            CRC_TABLA(145) = &HACC1
            CRC_TABLA(146) = &HAD81
            CRC_TABLA(147) = &H6D40
            CRC_TABLA(148) = &HAF01
            CRC_TABLA(149) = &H6FC0
            CRC_TABLA(150) = &H6E80
            CRC_TABLA(151) = &HAE41
            CRC_TABLA(152) = &HAA01
            CRC_TABLA(153) = &H6AC0
            CRC_TABLA(154) = &H6B80
            CRC_TABLA(155) = &HAB41
            CRC_TABLA(156) = &H6900
            CRC_TABLA(157) = &HA9C1
            CRC_TABLA(158) = &HA881
            CRC_TABLA(159) = &H6840
            CRC_TABLA(160) = &H7800
            CRC_TABLA(161) = &HB8C1
            CRC_TABLA(162) = &HB981
            CRC_TABLA(163) = &H7940
            CRC_TABLA(164) = &HBB01
            CRC_TABLA(165) = &H7BC0
            CRC_TABLA(166) = &H7A80
            CRC_TABLA(167) = &HBA41
            CRC_TABLA(168) = &HBE01
            CRC_TABLA(169) = &H7EC0
            CRC_TABLA(170) = &H7F80
            CRC_TABLA(171) = &HBF41
            CRC_TABLA(172) = &H7D00
            CRC_TABLA(173) = &HBDC1
            CRC_TABLA(174) = &HBC81
            CRC_TABLA(175) = &H7C40
            CRC_TABLA(176) = &HB401
            CRC_TABLA(177) = &H74C0
            CRC_TABLA(178) = &H7580
            CRC_TABLA(179) = &HB541
            CRC_TABLA(180) = &H7700
            CRC_TABLA(181) = &HB7C1
            CRC_TABLA(182) = &HB681
            CRC_TABLA(183) = &H7640
            CRC_TABLA(184) = &H7200
            CRC_TABLA(185) = &HB2C1
            CRC_TABLA(186) = &HB381
            CRC_TABLA(187) = &H7340
            CRC_TABLA(188) = &HB101
            CRC_TABLA(189) = &H71C0
            CRC_TABLA(190) = &H7080
            CRC_TABLA(191) = &HB041
            CRC_TABLA(192) = &H5000
            CRC_TABLA(193) = &H90C1
            CRC_TABLA(194) = &H9181
            CRC_TABLA(195) = &H5140
            CRC_TABLA(196) = &H9301
            CRC_TABLA(197) = &H53C0
            CRC_TABLA(198) = &H5280
            CRC_TABLA(199) = &H9241
            CRC_TABLA(200) = &H9601
            CRC_TABLA(201) = &H56C0
            CRC_TABLA(202) = &H5780
            CRC_TABLA(203) = &H9741
            CRC_TABLA(204) = &H5500
            CRC_TABLA(205) = &H95C1
            CRC_TABLA(206) = &H9481
            CRC_TABLA(207) = &H5440
            CRC_TABLA(208) = &H9C01
            CRC_TABLA(209) = &H5CC0
            CRC_TABLA(210) = &H5D80
            CRC_TABLA(211) = &H9D41
            CRC_TABLA(212) = &H5F00
            CRC_TABLA(213) = &H9FC1
            CRC_TABLA(214) = &H9E81
            CRC_TABLA(215) = &H5E40
            CRC_TABLA(216) = &H5A00
            CRC_TABLA(217) = &H9AC1
            CRC_TABLA(218) = &H9B81
            CRC_TABLA(219) = &H5B40
            CRC_TABLA(220) = &H9901
            CRC_TABLA(221) = &H59C0
            CRC_TABLA(222) = &H5880
            CRC_TABLA(223) = &H9841
            CRC_TABLA(224) = &H8801
            CRC_TABLA(225) = &H48C0
            CRC_TABLA(226) = &H4980
            CRC_TABLA(227) = &H8941
            CRC_TABLA(228) = &H4B00
            CRC_TABLA(229) = &H8BC1
            CRC_TABLA(230) = &H8A81
            CRC_TABLA(231) = &H4A40
            CRC_TABLA(232) = &H4E00
            CRC_TABLA(233) = &H8EC1
            CRC_TABLA(234) = &H8F81
            CRC_TABLA(235) = &H4F40
            CRC_TABLA(236) = &H8D01
            CRC_TABLA(237) = &H4DC0
            CRC_TABLA(238) = &H4C80
            CRC_TABLA(239) = &H8C41
            CRC_TABLA(240) = &H4400
            CRC_TABLA(241) = &H84C1
            CRC_TABLA(242) = &H8581
            CRC_TABLA(243) = &H4540
            CRC_TABLA(244) = &H8701
            CRC_TABLA(245) = &H47C0
            CRC_TABLA(246) = &H4680
            CRC_TABLA(247) = &H8641
            CRC_TABLA(248) = &H8201
            CRC_TABLA(249) = &H42C0
            CRC_TABLA(250) = &H4380
            CRC_TABLA(251) = &H8341
            CRC_TABLA(252) = &H4100
            CRC_TABLA(253) = &H81C1
            CRC_TABLA(254) = &H8081
            CRC_TABLA(255) = &H4040
            ' Comprobar que Datos
            If IsNothing(datos) Then
                ' A Nothing input returns {0, 0, 0}, the same array an empty byte array produces,
                ' so the result alone cannot tell the two cases apart.
                resultado(0) = 0
                resultado(1) = 0

                Return resultado

            End If

            ' a is declared outside the For statement, so its value survives the loop and is read
            ' afterwards as the byte count.
            Dim REG_CRC As UShort, a As Integer
            ' As in obtener_crc, a zero start means an empty input leaves the checksum at 0.
            REG_CRC = &H0
            ' For an empty array the upper bound is -1, the body never runs and a stays 0. For n
            ' bytes the loop exits with a equal to n, one past the last index.
            For a = 0 To datos.Length - 1
                ' Shifts the register right by 8, then XORs in the table entry chosen by the low 8
                ' bits of (register Xor current byte). datos(a) is read late-bound because datos
                ' is untyped, and the result always fits back into the UShort.
                REG_CRC = (REG_CRC >> &H8) Xor CRC_TABLA((REG_CRC Xor datos(a)) And &HFF)
            Next a
            ' CStr turns the UShort into decimal text and CInt parses it back, so the stored
            ' Integer equals the register. For example, &H61B0 becomes "25008" and then 25008;
            ' every register value from 0 to 65535 fits in an Integer.
            resultado(0) = CInt(CStr(REG_CRC))
            ' After the loop a equals the number of bytes consumed. For "AB" the array therefore
            ' ends as {25008, 2, 0}, and for "A" as {12480, 1, 0}.
            resultado(1) = CInt(CStr(a))

            ' Index 2 is never written, so it is always returned as 0.
            Return resultado
        Catch ex As Exception
            ' Clearing Err resets the Visual Basic Err object. Execution then falls to End
            ' Function with no Return, so the function result is Nothing, not resultado.
            Err.Clear()
        End Try
    End Function


End Module
