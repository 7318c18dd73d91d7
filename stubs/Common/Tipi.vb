' Stand-in for the enums of the outside Common assembly (its module Tipi), written from the
' callers in src/. The numbers of CategorieDiDatabase are the slots of the registry (0-24), in the
' order of CGestDatabase.ListaCategorieDB.
Namespace Global.Common

    Public Module Tipi

        Public Enum CategorieDiDatabase
            AirElements = 0
            Batterie = 1
            Compressori = 2
            ScambiatoreCalore = 3
            Idraulico = 4
            Materiali = 5
            NonImpostata = 6
            Piastre = 7
            Pompa = 8
            ScambiatoreUniversale = 9
            Tubi = 10
            TubiInTubo = 11
            Ventilatori = 12
            FascioTubieroElettrico = 13
            HeatPipe = 14
            Drawings = 15
            Clienti = 16
            Fluidi = 17
            Connessioni = 18
            HeatPipeWA = 19
            Coax = 20
            TTnew = 21
            BatterieElettriche = 22
            BatterieSmoothElettriche = 23
            VaporizzatoriElettrici = 24
        End Enum

        ' The numbers go into SQL and into Tipologia, and are compared with those of the nested
        ' CDriverFluidi.TipoFluidoConst: a name in both has the same number. The four SubCritico_*
        ' play the part of LiquidoPuro_Primario, LiquidoPuro_Secondario, LiquidoMiscela_Primario and
        ' LiquidoMiscela_Secondario (1, 11, 2, 12); Organico, the custom fluid, differs from them.
        Public Enum TipoFluidoConst
            LiquidoPuro = 1
            GasPuro = 3
            Umido = 10
            Refrigerante_PROP8 = 18
            Organico = 99
            SubCritico_Acqua = 1
            SubCritico_Freon = 11
            SubCritico_Miscela = 2
            SubCritico_Organico = 12
        End Enum

        ' The data structure of a user fluid, stored in Tbl_NewFluidi_SFluids.TipoStruttura: the
        ' points table, the polynomial coefficients, or a pointer to a PROP8 file (3, as the SQL's
        ' "TipoStruttura = 3" and the nested enums of the mixtures have it).
        Public Enum TipoStruttura
            Classica = 1
            ConDescrizioneFissa = 2
            DerivatoProp8 = 3
            UserDefined_PropSingle = DerivatoProp8
        End Enum

        ' The specialisations of a material: the value is stored in Tbl_Materiale_Tipologia.IndiceEnum,
        ' and the materials driver loops over 0 to ScambiatoreRotido.
        Public Enum TipologiaMateriale
            Scambiatore_Circoli = 0
            ScambiatoreRotido = 6
        End Enum

        ' The coil modes: each has its geometry table; the value is stored in Tbl_Collettori.TipoBatteria.
        Public Enum EModalita
            Riscaldamento = 0
            Raffrescamento = 1
            EspansioneDiretta = 2
            Condensazione = 3
            Vapore = 4
            EvaporatoriaPompa = 5
        End Enum

        ' The application a tube is listed for: the value is Tbl_Applicazioni.IdApplicazione (the tube
        ' driver writes it into its SQL). No source gives the numbers: these are the stand-in's own.
        ' Nessuna is the tube lists' "no filter" default; Tutte, like Nessuna, keeps every type.
        Public Enum CategorieApplicazione
            Tutte = -1
            Nessuna = 0
            Batterie = 1
            Shell = 2
            Piastre = 3
            Coassiali = 4
            TubeInTube = 5
        End Enum

        ' The kind of a tube subtype: Tbl_SottoTipologie.IndiceEnumerato, and the IdTipologia of its
        ' parameters in Tbl_TubiParametri. The tube driver's ControllaDatabase writes the surface factor
        ' parameter for 1 and 71, the kinds whose tables it gives SurfaceFactor (Tbl_TubiLisci,
        ' Tbl_TubiGrooved); the other two numbers are the stand-in's own.
        Public Enum ETipoTubo
            nRigati = 1
            Alettati = 2
            Porosi = 3
            Grooved = 71
        End Enum

        ' The shell-and-tube exchanger kinds: FF..VE must be 1..7 (EliminaScambiatore loops over 1 to
        ' 7, one table each, in TabellaScambiatori's order); the value is stored in
        ' Tbl_Series.IdTipoScambiatore, Tbl_Profiles.IdProfilo and Tbl_PlateTypes.IndiceEnumerato.
        ' CD has no table of its own; the tube-in-tube driver loops from 1 to etfAltro, the highest.
        Public Enum fTipoFascio
            nessuno = 0
            FF = 1
            EV = 2
            CI = 3
            CE = 4
            EA = 5
            VI = 6
            VE = 7
            CD = 8
            etfAltro = 9
        End Enum

        ' The same kinds under the names that the tube-in-tube driver compares fTipoFascio with.
        Public Enum eTipoFascio
            etfNessuno = 0
            etfFluidoFluido = 1
            etfEvaporatore = 2
            etfCondensatoreInterno = 3
            etfCondensatoreEsterno = 4
            etfEvaporatoreAllagato = 5
            etfSteamCondInt = 6
            etfSteamCondEst = 7
            etfAltro = 9
        End Enum

        ' How a tube plate is laid out; stored in Tbl_Exch_Cond_Steam_est.IdModoPiastra (CalcTarget is
        ' that column's default). No source gives the numbers: these are the stand-in's own.
        Public Enum eModoPiastraTubiera
            Singola = 0
            P_Classica_Drv = 1
            TubolareClassico = 2
            ModelloBP = 3
            Modello_I = 4
            CalcTarget = 5
        End Enum

        ' A tube plate's configuration, Tbl_Plates.ConfigurazionePiastra, where 0 means "not set".
        Public Enum eConfigPiastra
            NormaleSuPiuDiUnaFila = 1
        End Enum

        ' The design mode of a profile, Tbl_Profiles.IdModo (-1 is the generic profile). The code
        ' names no member: this one is the default 0.
        Public Enum eModoProgettoFascioTubiero
            Standard = 0
        End Enum

        Public Enum Revisori
            Nessuno = 0
        End Enum

        ' The plate exchanger's modes: stored in Tbl_Fattori, Tbl_Connessioni_Piastre and
        ' Tbl_Tipologie as IndiceEnumerato and in Tbl_Profiles as IdProfilo. 0 is none of them
        ' (CaricaListaGeometrie's "no filter") and -1 marks the generic connection rows.
        Public Enum pTipoPiastre
            Fixed = 1
            Expl = 2
            Clean = 3
            VapoPure = 4
        End Enum

        ' The two sides of an exchanger, stored in Tbl_Fattori.Lato; the plate driver reads 2 as
        ' the secondary.
        Public Enum iCircuito
            Primario = 1
            Secondario = 2
        End Enum

        ' How a plate's exchange surface is computed, stored in SurfaceCalculationType (added
        ' with 0, the standard).
        Public Enum eTipoCalcoloSuperficie
            StandardTipoArea = 0
        End Enum

    End Module

End Namespace
