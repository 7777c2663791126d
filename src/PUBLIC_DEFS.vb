''' <summary>
''' The program's shared state: the offer header, its positions and their saved results, the
''' results table of the current position and the values every window and printout reads.
''' </summary>
Module PUBLIC_DEFS

    ' The user the program is set up for, and the second brand (settings file).
    Public PROG_USER As String = ""
    Public PROG_USER2 As String = ""
    Public ATLAS_PROGRAM_VERSION As Boolean
    Public WITHOUT_PRICES As Boolean

    ' Language, currency and price factors (settings file). Sconto multiplies the gross price.
    Public Lang_Name_Code As String = "EN"

    ''' <summary>The number of the language Lang_Name_Code: 0 English, 1 Italian, 2 French, 3 German, 4 Russian.</summary>
    Public ReadOnly Property Lang As Integer
        Get
            Return Math.Max(0, Array.IndexOf({"EN", "IT", "FR", "GE", "RU"}, Lang_Name_Code))
        End Get
    End Property
    Public Valuta As String = "EUR"
    Public CURRENCY_CODE As Integer
    Public FattPrezzo As Single = 1
    Public Sconto As Single = 1
    ' The exchange rate from the list prices to the offer currency.
    Public Cambio As Single = 1
    ' True prints powers in W, False in kcal/h.
    Public UniMis As Boolean = True

    ' Unit factors of the printed data: flows are divided by F3600, pressure drops multiplied by
    ' F10 and powers divided by F860. The saved results are in l/h, kPa and W.
    Public F3600 As Single = 1
    Public F10 As Single = 1
    Public F860 As Single = 1

    Public Const EUROVENT_CERTIFIED As String = "Eurovent certified performance"
    Public Const ProgramVersionEUROVENT As String = "PELNEDOR 1.0"
    Public Const Certif_Link_EUROVENT As String = "www.eurovent-certification.com"
    Public Const out_of_scope_of_Certif As String = "Out of the scope of the Eurovent certification"

    ''' <summary>The certification note printed before the link.</summary>
    Public Function Certif_Message_EUROVENT() As String
        Return "Check ongoing validity of certificate:"
    End Function

    Public WordUnavailableMsg As String = ""
    Public ExcelUnavailableMsg As String = ""

    ' Excel's user-interface language (settings file): the index into XCEL_LANGS and XCEL_LocalSum,
    ' whose SUM name the totals' FormulaLocal must use. Type2_EXCEL_EXPORT leaves the net of the
    ' Excel exports unrounded.
    Public XCEL_LANG_NUM As Integer = 0
    Public XCEL_LANGS() As String = {"English", "Dutch", "German", "French", "Spanish", "Finnish", "Italian", "Swedish", "Portuguese"}
    Public XCEL_LocalSum() As String = {"SUM", "SOM", "SUMME", "SOMME", "SUMA", "SUMMA", "SOMMA", "SUMMA", "SOMA"}
    Public Type2_EXCEL_EXPORT As Boolean

    ' The offer: header, positions 1..InOff.NumOfPositions and the saved results of each position
    ' per speed, Values_For_Proj_Saving(pos, 1..speeds).
    Public InOff As OfferHeader
    Public inp() As InpDatEachUnit
    Public Values_For_Proj_Saving(,) As ProjSavingValues
    Public ActualPos As Short
    Public Parm As ParmRec

    ' The results of the calculation for the current position: Values_From_Calc(unit) and the
    ' results table Txts(column, row), row 0 holding the titles. Block 1 of the table is
    ' ymin..ymax, block 2 y2min..y2max.
    Public Values_From_Calc() As CalcValues
    Public Txts(,) As String
    Public NumOfRows As Short
    Public LastTxts As Short
    Public ymin, ymax, y2min, y2max As Short
    Public SelectedModelName As String = ""
    Public CalcGrid_LandScape As Boolean
    Public FANCOIL_SELECTION_ERROR_CODE As Integer
    Public ProjArchiv As String = ""

    ' The unit being printed or shown.
    Public mdIdx As Short
    Public CoilType As Short
    Public Fun As Short
    Public TS As Single
    Public TE As Single
    Public QW, TU, dpw, PSE, L_A_T As Single

    ' Position in the offer texts (Wtabelle2).
    Public TextsActualPos As Short
    Public Actual_Texts_Field As Integer

    ' Accessories: the record read last and the accessory table AccLins(1..AcsryNumOfRec); the
    ' sheet row read last for the sheet users (MELREMEX and JALRAREL) and for the new accessories.
    Public AccLin As AccLinRec
    Public AccLins() As AccLinRec
    Public AcsryNumOfRec As Short
    Public AccLin_MELREMEX_JALRAREL() As String
    Public AccLin_NEW() As String
    Public AcsryRecNum As Short
    ' With AccesoriesSelection the accessories are chosen on their own, for the size
    ' AccesoriesSelection_Size (negative: any size).
    Public AccesoriesSelection As Boolean
    Public AccesoriesSelection_Size As Short

    ' Voltage names of the speed steps of the ECM series.
    Public VelocNam_CRS_ECM_19() As String = VoltNames(19)
    Public VelocNam_MTL_ECM_17() As String = VoltNames(17)
    Public VelocNam_CRSL_ECM_15() As String = VoltNames(15)

    ''' <summary>Steps 1..n from 1 V to 10 V, named like "5.5 V" (callers append "olt").</summary>
    Private Function VoltNames(ByVal n As Integer) As String()
        Dim names(n) As String
        For k As Integer = 1 To n
            names(k) = Format(1 + 9 * (k - 1) / (n - 1), "0.0").Replace(",", ".") & " V"
        Next
        Return names
    End Function

    ' The results window: the diagram of the water pressure drops in place of the powers (settings
    ' file), and why the calculation found no unit ("" when it found some).
    Public DPW_CHART As Boolean
    Public FANCOIL_SELECTION_ERROR_MESSAGE As String = ""

End Module

''' <summary>The offer header. The Stampo* print flags are -1 (print) or 0.</summary>
Public Structure OfferHeader
    Public NumOff, Dat, Customer, Agente, Job As String
    Public NumOfPositions As Short
    Public ProgramVersion As String
    Public StampoIntestaz, StampoDescr, StampoCondiz, StampoPrezGross, StampoPrezNet, StampoDISE As Short
    Public PrintDatiTec As Boolean
End Structure

''' <summary>The required conditions of one function: powers (W) and inlet air and water temperatures.</summary>
Public Structure FunData
    Public PS, PR, TS, TE As Single
End Structure

''' <summary>One position of the offer: the unit asked for and how it was selected.</summary>
Public Structure InpDatEachUnit
    Public Posiz As String
    Public NumUnit As Integer
    Public FanType, mdIdx, NumOfCoils, CoilType, CoilOption, Esecuz, QualiFun As Short
    Public ResaMax, ResaMaxModel As Integer
    Public SelectedUnit As Short
    Public speed As Integer
    Public SelectSpeedValue, SELECTED_SPEED_COLUMN, FirstSpeed, LastSpeed, FirstSpeed_FILLED, LastSpeed_FILLED As Short
    Public m3h As Single
    Public AirDat As Short
    Public UR1, TH As Single
    Public GlycolConcIdx, ExtPressIdx As Short
    Public IsSensPower As Boolean
    Public Raff, Risc As FunData
    Public dBa_Dat As Short
    Public dBA As Single
    Public SK_Version_MB, SK_Version_Eectric_Res, SK_Version_ELVIRA As Integer
    Public Filter, Connection_Side, Height, SpeedRange As Short
    ' Piece counts of the accessory slots, one character per slot (AccessoriesCalcs).
    Public AccSelected, AccSelected2 As String
End Structure

''' <summary>The saved results of the chosen unit of a position at one speed.</summary>
Public Structure ProjSavingValues
    Public ActualModelName, ActualModelName_GARREREL, CodiceMagaz, MODEL_DESCR_BY_EXECUTION, DIMENSION, SPEED_NAME As String
    Public AirFlowM3h, md, MotorW, VOLT, PREZ As Single
    Public Riscqw, RiscTU, Riscdpw, RiscPower, RiscPSE, RiscLAT, RiscRows As Single
    Public RiscSpeed As Short
    Public RiscNoiseCriteria, RiscNoiseR, RiscThrowDistance As Single
    Public RiscDBAp, RiscDBAp_in, RiscDBAp_out, RiscDBAW, RiscDBAW_in, RiscDBAW_out As Single
    Public Raffqw, RaffTU, Raffdpw, RaffPower, RaffPSE, RaffLAT, RaffRows, Condensed_water As Single
    Public RaffSpeed As Short
    Public RaffNoiseCriteria, RaffNoiseR, RaffThrowDistance As Single
    Public RaffDBAp, RaffDBAp_in, RaffDBAp_out, RaffDBAW, RaffDBAW_in, RaffDBAW_out As Single
End Structure

''' <summary>The calculated unit number n of the results window: its size, air flow and its results at each speed, its own speed being Speeds(Speed).</summary>
Public Structure CalcValues
    Public md, Speed As Short
    Public AirFlowReal As Single
    Public Speeds() As ProjSavingValues
End Structure

Public Structure ParmRec
    Public PressedKey As Integer
End Structure

''' <summary>One accessory of the accessory table.</summary>
Public Structure AccLinRec
    Public SIGLA, SIGLA_USER, PARTE, DESCR, SERIE, VERS, ORDINAM, GARREREL, IsForMelremex, rensanex As String
    Public Prezzo, prezzo2, prezzo3, Price_SYROTOR_D, PriceJalrarel As String
    Public SIZE1, SIZE2, SIZE1CCN, SIZE2CCN, SIZE1CRR, SIZE2CRR, SIZE1FSL, SIZE2FSL, SIZE1MT, SIZE2MT, SIZE1SK, SIZE2SK As String
    Public Sizes2T_CRC, Sizes2T_CRR, Sizes2T_CRT, Sizes2T_SLIM, Sizes4T_CRC, Sizes4T_CRT, Sizes4T_SLIM As String
End Structure
