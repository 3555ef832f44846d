Imports System.IO
Imports pmInterface

Partial Public Class dspVersion

	''' <summary>
	''' Creates MarginSettings and SymbolRootMargin. It fills them with one default settings row and
	''' per-contract margins for the standard futures roots, each flagged StandardRoot = 1. Errors
	''' are logged and never rethrown.
	''' </summary>
	Private Sub PerformMainUpdate2p0p147b()

		Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
		Dim cmd As New SqlServerCe.SqlCeCommand

        Dim sCmd As String = "CREATE TABLE MarginSettings( "
        sCmd += "EquitiesMarginPercent [float] NOT NULL, "
		sCmd += "MajorCurrencyMargin [float] NOT NULL,  "
		sCmd += "MinorCurrencyMargin [float] NOT NULL  "
		sCmd += ") "

		Try
			cn.Open()

			' Each step has its own Try, so a failing CREATE, such as when the table already
			' exists, is logged and the following steps still run.
			Try
				ExecuteSqlCeCommand(cn, sCmd)
			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

			Try
				' MarginSettings has no key, so this insert adds another default row each time it
				' runs, even when the table already existed and the create above failed. The
				' defaults are EquitiesMarginPercent 50, MajorCurrencyMargin 50 and
				' MinorCurrencyMargin 20.
				sCmd = "INSERT INTO MarginSettings (EquitiesMarginPercent,MajorCurrencyMargin,MinorCurrencyMargin) VALUES (50,50,20)"
				ExecuteSqlCeCommand(cn, sCmd)
			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

			sCmd = "CREATE TABLE SymbolRootMargin(SymbolRoot [nvarchar](50) NOT NULL PRIMARY KEY, MarginPerContract [float] NOT NULL, StandardRoot bit NOT NULL)"
			Try
				ExecuteSqlCeCommand(cn, sCmd)
			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

			' All SymbolRootMargin inserts share one Try with no transaction. SymbolRoot is the
			' primary key, so an insert for a root that already exists throws. The rows before it
			' stay and every root after it is skipped, so a rerun on a partly filled table stops
			' at the first existing root.
			Try
                '   NOTE: as of 2011-Nov-17, used average of NinjaTrader and video/documentation for charter from Nov.
                '           estimated dollar values for futures
                '           some of these differ from NinjaTrader's "dream" amounts but are closer to his "realistic" amounts

				'		PERCENTAGE
				'		EQUITIES
				'		ES	E-MINI S&P 500	5000
				'		EMD	E-MINI MIDCAP 400	7500
				'		TF	MINI RUSSELL 2000 (ICE)	3500
				'		NQ	E-MINI NASDAQ 100	3500
				'		YM	MINI DOW JONES ($5)	5000
				'		SP	S&P 500 (CME)	25000
				'		ND	NASDAQ 100 (CME)	17500
				'		DJ	DOW JONES ($10) (CBOT)	10000
				'		NK	NIKKEI ($ BASED) (CME)	5313

				'		INDICES
				'		FDAX	DAX	13595
				'		FESX	DJ STOXX 50 INDEX	2011
				'		FESB	DJ EURO STOXX BANKS	680
				'		FSTB	DJ STOXX 600 BANKS	645
				'		FSTG	DJ STOXX 600 INDST G&S	1210

				'		INTEREST RATES
				'		FGBS	EURO-SCHATZ	470
				'		FGBM	EURO-BOBL	1250
				'		FGBL	EURO-BUND	1870
				'		FGBX	EURO-BUXL	3170

				'		FSTU	DJ STOXX 600 UTILITY	1090

				'		FX NORMAL
				'		AD	AUSTRALIAN DLR	2363
				'		BP	BRITISH POUND	2025
				'		CD	CANADIAN DLR	2160
				'		EC	EURO CURRENCY	5400
				'		JY	JAPANESE YEN	3375
				'		MP1	MEXICAN PESO	2188
				'		NE1	NEW ZEALAND DLR	2025
				'		SF	SWISS FRANC	3038

				'		FX E-forms
				'		DX	DOLLAR INDEX (ICE)	1463
				'		E7	MINI EURO	2700
				'		J7	MINI YEN	1688
				'		M6A	E-MICRO AUD/USD	236
				'		M6B	E-MICRO GBP/USD	243
				'		M6E	E-MICRO EUR/USD	540

				'		INTEREST RATES
				'		US	30-YR T-BOND	2970
				'		TY	10-YR T-NOTE	1755
				'		FV	5-YR T-NOTE	1215
				'		TU	2-YR T-NOTE	810
				'		ED	EURODOLLAR (CME)	608

				'		METALS	
				'		GC	GOLD (COMEX)	6075
				'		ZG	GOLD (NYSE LIFFE)	6075
				'		SI	SILVER (COMEX)	27000
				'		ZI	SILVER (NYSE LIFFE)	27000
				'		HG	COPPER (COMEX)	5738
				'		PA	PALLADIUM (NYMEX)	5775
				'		PL	PLATINUM (NYMEX)	3850

				'		YG	MINI GOLD (NYSE LIFFE)	2025
				'		YI	MINI SILVER (NYSE LIFFE)	5400

				'		ENERGIES	
				'		CL	CRUDE OIL	8438
				'		NG	NATURAL GAS	3713
				'		HO	HEATING OIL	8438
				'		RB	RBOB GASOLINE	11475

				'		QM	E-MINY CRUDE OIL	4219
				'		QN	E-MINY NATURAL GAS	929

				'		QH	E-MINY HEATING OIL	4219
				'		QU	E-MINY RBOB GASOLINE	5738

				'		AGRICULTURALS	
				'		W	WHEAT	4050
				'		C	CORN	2363
				'		O	OATS	1350
				'		S	SOYBEANS	3713
				'		BO	SOYBEAN OIL	1688
				'		SM	SOYBEAN MEAL	2363
				'		RR	ROUGH RICE	2025
				'		DA	MILK (CME)	2025
				'		CB	BUTTER (CME)	1620

				'		YW	MINI WHEAT	810
				'		YC	MINI CORN	473
				'		YK	MINI SOYBEANS	743

				'		LIVESTOCK	
				'		LH	LEAN HOGS	1688
				'		LC	LIVE CATTLE	1620
				'		FC	FEEDER CATTLE	2025

				'		SOFTS	
				'		KC	COFFEE	7560
				'		CT	COTTON	8400
				'		OJ	FROZEN OJ	1680
				'		CC	COCOA	1750
				'		SB	SUGAR #11	2940
				'		LB	LUMBER (CME)	2250

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('ES',5000,1)"
				' Margins are per contract, in the currency the 2.0.148 update sets for each root:
				' euros for the Eurex roots and dollars for the rest.
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('EMD',7500,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('TF',3500,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('NQ',3500,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YM',5000,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('SP',25000,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('ND',17500,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('DJ',10000,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('NK',5313,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FDAX',13595,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FESX',2011,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FESB',680,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FSTB',645,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FSTG',1210,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FGBS',470,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FGBM',1250,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FGBL',1870,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FGBX',3170,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FSTU',1090,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('AD',2363,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('BP',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('CD',2160,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('EC',5400,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('JY',3375,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('MP1',2188,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('NE1',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('SF',3038,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('DX',1463,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('E7',2700,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('J7',1688,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('M6A',236,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('M6B',243,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('M6E',540,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('US',2970,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('TY',1755,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FV',1215,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('TU',810,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('ED',608,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('GC',6075,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('ZG',6075,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('SI',27000,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('ZI',27000,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('HG',5738,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('PA',5775,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('PL',3850,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YG',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YI',5400,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('CL',8438,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('NG',3713,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('HO',8438,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('RB',11475,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('QM',4219,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('QN',929,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('QH',4219,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('QU',5738,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('W',4050,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('C',2363,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('O',1350,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('S',3713,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('BO',1688,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('SM',2363,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('RR',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('DA',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('CB',1620,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YW',810,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YC',473,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('YK',743,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('LH',1688,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('LC',1620,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('FC',2025,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('KC',7560,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('CT',8400,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('OJ',1680,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('CC',1750,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('SB',2940,1)"
				ExecuteSqlCeCommand(cn, sCmd)

				sCmd = "INSERT INTO SymbolRootMargin (SymbolRoot,MarginPerContract,StandardRoot) VALUES ('LB',2250,1)"
				ExecuteSqlCeCommand(cn, sCmd)

			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

		Catch ex As Exception
			pmError.PexErrorLog.Write(ex.Message)
		Finally
			' Close and Dispose run even when Open failed, so the connection is released on every
			' path.
			cn.Close()
			cn.Dispose()
		End Try

	End Sub

	''' <summary>
	''' Adds CurrencySymbol and Description to SymbolRootMargin and fills them for the roots
	''' inserted by the 2.0.147b update, so it must run after that update.
	''' </summary>
	Private Sub PerformMainUpdate2p0p148()

		Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
		Dim cmd As New SqlServerCe.SqlCeCommand
		Dim sCmd As String = ""

		Try
			cn.Open()

			'   default to using "$" for first version
			sCmd = "Alter Table SymbolRootMargin Add CurrencySymbol nvarchar(50), Description nvarchar(256)"
			ExecuteSqlCeCommand(cn, sCmd)

			' One parameterized command serves every root. The parameter sizes 256, 50 and 50
			' match the Description, CurrencySymbol and SymbolRoot columns.
			sCmd = "Update SymbolRootMargin Set Description=@Description, CurrencySymbol=@CurrencySymbol where SymbolRoot=@SymbolRoot"
			cmd = New SqlServerCe.SqlCeCommand(sCmd, cn)
			cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 256)
			cmd.Parameters.Add("@CurrencySymbol", SqlDbType.NVarChar, 50)
			cmd.Parameters.Add("@SymbolRoot", SqlDbType.NVarChar, 50)

			' A root with no row in SymbolRootMargin matches nothing and is passed over without
			' error. Any exception stops the remaining updates. Those already run stay, since
			' there is no transaction.
			Try
				'		USDs
				'		EQUITIES
				'		ES	E-MINI S&P 500	$
				'		EMD	E-MINI MIDCAP 400	$
				'		TF	MINI RUSSELL 2000 (ICE)	$
				'		NQ	E-MINI NASDAQ 100	$
				'		YM	MINI DOW JONES ($5)	$
				'		SP	S&P 500 (CME)	$
				'		ND	NASDAQ 100 (CME)	$
				'		DJ	DOW JONES ($10) (CBOT)	$
				'		NK	NIKKEI ($ BASED) (CME)	$

				UpdateSymbolRoot(cmd, "ES", "$", "E-MINI S&P 500")
				UpdateSymbolRoot(cmd, "EMD", "$", "E-MINI MIDCAP 400")
				UpdateSymbolRoot(cmd, "TF", "$", "MINI RUSSELL 2000 (ICE)")
				UpdateSymbolRoot(cmd, "NQ", "$", "E-MINI NASDAQ 100")
				UpdateSymbolRoot(cmd, "YM", "$", "MINI DOW JONES ($5)")
				UpdateSymbolRoot(cmd, "SP", "$", "S&P 500 (CME)")
				UpdateSymbolRoot(cmd, "ND", "$", "NASDAQ 100 (CME)")
				UpdateSymbolRoot(cmd, "DJ", "$", "DOW JONES ($10) (CBOT)")
				UpdateSymbolRoot(cmd, "NK", "$", "NIKKEI ($ BASED) (CME)")

				'		EUROs
				'		INDICES
				'		FDAX	DAX	€
				'		FESX	DJ STOXX 50 INDEX	€
				'		FESB	DJ EURO STOXX BANKS	€
				'		FSTB	DJ STOXX 600 BANKS	€
				'		FSTG	DJ STOXX 600 INDST G&S	€

				'		INTEREST RATES
				'		FGBS	EURO-SCHATZ	€
				'		FGBM	EURO-BOBL	€
				'		FGBL	EURO-BUND	€
				'		FGBX	EURO-BUXL	€

				'		FSTU	DJ STOXX 600 UTILITY	€

				UpdateSymbolRoot(cmd, "FDAX", "€", "DAX")
				UpdateSymbolRoot(cmd, "FESX", "€", "DJ STOXX 50 INDEX")
				UpdateSymbolRoot(cmd, "FESB", "€", "DJ EURO STOXX BANKS")
				UpdateSymbolRoot(cmd, "FSTB", "€", "DJ STOXX 600 BANKS")
				UpdateSymbolRoot(cmd, "FSTG", "€", "DJ STOXX 600 INDST G&S")
				UpdateSymbolRoot(cmd, "FGBS", "€", "EURO-SCHATZ")
				UpdateSymbolRoot(cmd, "FGBM", "€", "EURO-BOBL")
				UpdateSymbolRoot(cmd, "FGBL", "€", "EURO-BUND")
				UpdateSymbolRoot(cmd, "FGBX", "€", "EURO-BUXL")
				UpdateSymbolRoot(cmd, "FSTU", "€", "DJ STOXX 600 UTILITY")

				'		USDs
				'		FX NORMAL
				'		AD	AUSTRALIAN DLR	$
				'		BP	BRITISH POUND	$
				'		CD	CANADIAN DLR	$
				'		EC	EURO CURRENCY	$
				'		JY	JAPANESE YEN	$
				'		MP1	MEXICAN PESO	$
				'		NE1	NEW ZEALAND DLR	$
				'		SF	SWISS FRANC	$

				'		FX E-forms
				'		DX	DOLLAR INDEX (ICE)	$
				'		E7	MINI EURO	$
				'		J7	MINI YEN	$
				'		M6A	E-MICRO AUD/USD	$
				'		M6B	E-MICRO GBP/USD	$
				'		M6E	E-MICRO EUR/USD	$

				'		INTEREST RATES
				'		US	30-YR T-BOND	$
				'		TY	10-YR T-NOTE	$
				'		FV	5-YR T-NOTE	$
				'		TU	2-YR T-NOTE	$
				'		ED	EURODOLLAR (CME)	$

				UpdateSymbolRoot(cmd, "AD", "$", "AUSTRALIAN DLR")
				UpdateSymbolRoot(cmd, "BP", "$", "BRITISH POUND")
				UpdateSymbolRoot(cmd, "CD", "$", "CANADIAN DLR")
				UpdateSymbolRoot(cmd, "EC", "$", "EURO CURRENCY")
				UpdateSymbolRoot(cmd, "JY", "$", "JAPANESE YEN")
				UpdateSymbolRoot(cmd, "MP1", "$", "MEXICAN PESO")
				UpdateSymbolRoot(cmd, "NE1", "$", "NEW ZEALAND DLR")
				UpdateSymbolRoot(cmd, "SF", "$", "SWISS FRANC")
				UpdateSymbolRoot(cmd, "DX", "$", "DOLLAR INDEX (ICE)")
				UpdateSymbolRoot(cmd, "E7", "$", "MINI EURO")
				UpdateSymbolRoot(cmd, "J7", "$", "MINI YEN")
				UpdateSymbolRoot(cmd, "M6A", "$", "E-MICRO AUD/USD")
				UpdateSymbolRoot(cmd, "M6B", "$", "E-MICRO GBP/USD")
				UpdateSymbolRoot(cmd, "M6E", "$", "E-MICRO EUR/USD")

				UpdateSymbolRoot(cmd, "US", "$", "30-YR T-BOND")
				UpdateSymbolRoot(cmd, "TY", "$", "10-YR T-NOTE")
				UpdateSymbolRoot(cmd, "FV", "$", "5-YR T-NOTE")
				UpdateSymbolRoot(cmd, "TU", "$", "2-YR T-NOTE")
				UpdateSymbolRoot(cmd, "ED", "$", "EURODOLLAR (CME)")

				'		METALS	$
				'		GC	GOLD (COMEX)	$
				'		ZG	GOLD (NYSE LIFFE)	$
				'		SI	SILVER (COMEX)	$
				'		ZI	SILVER (NYSE LIFFE)	$
				'		HG	COPPER (COMEX)	$
				'		PA	PALLADIUM (NYMEX)	$
				'		PL	PLATINUM (NYMEX)	$

				'		YG	MINI GOLD (NYSE LIFFE)	$
				'		YI	MINI SILVER (NYSE LIFFE)	$

				UpdateSymbolRoot(cmd, "GC", "$", "GOLD (COMEX)")
				UpdateSymbolRoot(cmd, "ZG", "$", "GOLD (NYSE LIFFE)")
				UpdateSymbolRoot(cmd, "SI", "$", "SILVER (COMEX)")
				UpdateSymbolRoot(cmd, "ZI", "$", "SILVER (NYSE LIFFE)")
				UpdateSymbolRoot(cmd, "HG", "$", "COPPER (COMEX)")
				UpdateSymbolRoot(cmd, "PA", "$", "PALLADIUM (NYMEX)")
				UpdateSymbolRoot(cmd, "PL", "$", "PLATINUM (NYMEX)")
				UpdateSymbolRoot(cmd, "YG", "$", "MINI GOLD (NYSE LIFFE)")
				UpdateSymbolRoot(cmd, "YI", "$", "MINI SILVER (NYSE LIFFE)")

				'		ENERGIES	$
				'		CL	CRUDE OIL	$
				'		NG	NATURAL GAS	$
				'		HO	HEATING OIL	$
				'		RB	RBOB GASOLINE	$

				'		QM	E-MINY CRUDE OIL	$
				'		QN	E-MINY NATURAL GAS	$

				'		QH	E-MINY HEATING OIL	$
				'		QU	E-MINY RBOB GASOLINE	$

				UpdateSymbolRoot(cmd, "CL", "$", "CRUDE OIL")
				UpdateSymbolRoot(cmd, "NG", "$", "NATURAL GAS")
				UpdateSymbolRoot(cmd, "HO", "$", "HEATING OIL")
				UpdateSymbolRoot(cmd, "RB", "$", "RBOB GASOLINE")
				UpdateSymbolRoot(cmd, "QM", "$", "E-MINY CRUDE OIL")
				UpdateSymbolRoot(cmd, "QN", "$", "E-MINY NATURAL GAS")
				UpdateSymbolRoot(cmd, "QH", "$", "E-MINY HEATING OIL")
				UpdateSymbolRoot(cmd, "QU", "$", "E-MINY RBOB GASOLINE")

				'		AGRICULTURALS	$
				'		W	WHEAT	$
				'		C	CORN	$
				'		O	OATS	$
				'		S	SOYBEANS	$
				'		BO	SOYBEAN OIL	$
				'		SM	SOYBEAN MEAL	$
				'		RR	ROUGH RICE	$
				'		DA	MILK (CME)	$
				'		CB	BUTTER (CME)	$

				'		YW	MINI WHEAT	$
				'		YC	MINI CORN	$
				'		YK	MINI SOYBEANS	$

				UpdateSymbolRoot(cmd, "W", "$", "WHEAT")
				UpdateSymbolRoot(cmd, "C", "$", "CORN")
				UpdateSymbolRoot(cmd, "O", "$", "OATS")
				UpdateSymbolRoot(cmd, "S", "$", "SOYBEANS")
				UpdateSymbolRoot(cmd, "BO", "$", "SOYBEAN OIL")
				UpdateSymbolRoot(cmd, "SM", "$", "SOYBEAN MEAL")
				UpdateSymbolRoot(cmd, "RR", "$", "ROUGH RICE")
				UpdateSymbolRoot(cmd, "DA", "$", "MILK (CME)")
				UpdateSymbolRoot(cmd, "CB", "$", "BUTTER (CME)")

				UpdateSymbolRoot(cmd, "YW", "$", "MINI WHEAT")
				UpdateSymbolRoot(cmd, "YC", "$", "MINI CORN")
				UpdateSymbolRoot(cmd, "YK", "$", "MINI SOYBEANS")

				'		LIVESTOCK	$
				'		LH	LEAN HOGS	$
				'		LC	LIVE CATTLE	$
				'		FC	FEEDER CATTLE	$

				UpdateSymbolRoot(cmd, "LH", "$", "LEAN HOGS")
				UpdateSymbolRoot(cmd, "LC", "$", "LIVE CATTLE")
				UpdateSymbolRoot(cmd, "FC", "$", "FEEDER CATTLE")

				'		SOFTS	$
				'		KC	COFFEE	$
				'		CT	COTTON	$
				'		OJ	FROZEN OJ	$
				'		CC	COCOA	$
				'		SB	SUGAR #11	$
				'		LB	LUMBER (CME)	$

				UpdateSymbolRoot(cmd, "KC", "$", "COFFEE")
				UpdateSymbolRoot(cmd, "CT", "$", "COTTON")
				UpdateSymbolRoot(cmd, "OJ", "$", "FROZEN OJ")
				UpdateSymbolRoot(cmd, "CC", "$", "COCOA")
				UpdateSymbolRoot(cmd, "SB", "$", "SUGAR #11")
				UpdateSymbolRoot(cmd, "LB", "$", "LUMBER (CME)")

			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

		Catch ex As Exception
			pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.148: " + ex.Message)
		Finally
			cn.Close()
			cn.Dispose()
		End Try

	End Sub

	Private Sub UpdateSymbolRoot(ByRef cmd As SqlServerCe.SqlCeCommand, sSymbolRoot As String, sCurrencySymbol As String, sDescription As String)
		cmd.Parameters("@Description").Value = sDescription
		cmd.Parameters("@CurrencySymbol").Value = sCurrencySymbol
		cmd.Parameters("@SymbolRoot").Value = sSymbolRoot
		cmd.ExecuteNonQuery()
	End Sub

	''' <summary>
	''' Rebuilds CommissionSlippage from scratch, with one row per category: Future, Currency and
	''' Stock.
	''' </summary>
	Private Sub PerformMainUpdate2p0p149()

		Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
		Dim cmd As New SqlServerCe.SqlCeCommand

		Dim sCmd As String = "DROP TABLE CommissionSlippage"

		Try
			cn.Open()

			' DROP fails when the table does not exist yet; that is logged and the create still
			' runs. When the table does exist, all its rows are discarded, so any edited
			' categories return to the three defaults below.
			Try
				ExecuteSqlCeCommand(cn, sCmd)
			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

			sCmd = "CREATE TABLE CommissionSlippage( "
			' CSCategory is the key, so each of the categories 1 to 3 can appear only once. Every
			' column is NOT NULL, so each insert must supply all twelve values.
			sCmd += "CSCategory [int] NOT NULL PRIMARY KEY, "
			sCmd += "CSDescription [nvarchar](50) NOT NULL,  "

			sCmd += "CommissionMethod [int] NOT NULL, "
			sCmd += "CommissionPerContract [float] NOT NULL,  "
			sCmd += "CommissionPerTrade [float] NOT NULL,  "
			sCmd += "CommissionPipsPerSide [int] NOT NULL,  "
			sCmd += "SlippageMethodAdjustPrice  [bit] NOT NULL,  "
			sCmd += "SlippageMethod  [int] NOT NULL,  "
			sCmd += "SlippageTickMove  [int] NOT NULL,  "
			sCmd += "SlippageContractAmount  [float] NOT NULL,  "
			sCmd += "SlippageTradeAmount  [float] NOT NULL,  "
			sCmd += "SlippagePipsPerSide  [int] NOT NULL  "
			sCmd += ") "

			Try
				ExecuteSqlCeCommand(cn, sCmd)
			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

			Try
				sCmd = "INSERT INTO CommissionSlippage (CSCategory,CSDescription,CommissionMethod,CommissionPerContract,CommissionPerTrade,CommissionPipsPerSide,"
				sCmd += "SlippageMethodAdjustPrice,SlippageMethod,SlippageTickMove,SlippageContractAmount,SlippageTradeAmount,SlippagePipsPerSide) VALUES("

				' Values are positional against the column list above: category, description,
				' commission method, per contract, per trade, commission pips per side, slippage
				' adjust price, slippage method, tick move, contract amount, trade amount,
				' slippage pips per side. For sStk, CSCategory is 3, CommissionMethod is 4 and
				' SlippageMethod is 4. Futures and currencies use method 1 for both. The extra
				' spaces in sFut are plain SQL whitespace.
				Dim sFut As String = "1,'Future',1,0,0,0,   0,1,0,0,0,0"
				Dim sCur As String = "2,'Currency',1,0,0,0,0,1,0,0,0,0"
				Dim sStk As String = "3,'Stock',4,0,0,0,0,4,0,0,0,0"

				' Each row is the shared column prefix plus its own value list and a closing
				' parenthesis. If one insert fails, the later ones are skipped.
				ExecuteSqlCeCommand(cn, sCmd + sFut + ")")
				ExecuteSqlCeCommand(cn, sCmd + sCur + ")")
				ExecuteSqlCeCommand(cn, sCmd + sStk + ")")

			Catch ex As Exception
				pmError.PexErrorLog.Write(ex.Message)
			End Try

		Catch ex As Exception
			pmError.PexErrorLog.Write(ex.Message)
		Finally
			cn.Close()
			cn.Dispose()
		End Try

	End Sub

	''' <summary>
	''' Adds per-instrument commission and slippage columns matching CommissionSlippage, removes the
	''' basis-point columns and sets every instrument to use the category defaults.
	''' </summary>
	Private Sub PerformMainUpdate2p0p150()

		Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))

		Try
			cn.Open()

			' No step here has its own Try, so a failure in the add, either drop or the update
			' skips every step after it, while the steps already done remain. The new columns are
			' nullable, so existing rows hold NULL in them until the update below fills them.
			Dim sCmd As String = "ALTER TABLE Instrument Add "
			sCmd += "UseCommissionDefaults bit null, CommissionMethod int NULL, CommissionPipsPerSide int null,"
			sCmd += "UseSlippageDefaults bit null, SlippageMethodAdjustPrice bit null, SlippageMethod int NULL, SlippageContractAmount float null,"
			sCmd += "SlippageTradeAmount float null, SlippagePipsPerSide int null"
			ExecuteSqlCeCommand(cn, sCmd)

			' Dropping a column that is already gone throws. This also skips the default update
			' below.
			sCmd = "ALTER TABLE Instrument Drop Column CommissionBasisPoints"
			ExecuteSqlCeCommand(cn, sCmd)

			sCmd = "ALTER TABLE Instrument Drop Column SlippageBasisPoints"
			ExecuteSqlCeCommand(cn, sCmd)

			'	default setting would be to use defaults and only manually
			'	enter values for uncommon instruments
			sCmd = "Update Instrument Set UseCommissionDefaults=1,CommissionMethod=1,"
			' CommissionPerTrade is set here but is not added above, so Instrument must already
			' have that column. If it does not, this update fails, the error is logged and no row
			' gets the defaults.
			sCmd += "CommissionPerTrade=0,CommissionPipsPerSide=0,"
			sCmd += "UseSlippageDefaults=1,SlippageMethodAdjustPrice=1,"
			sCmd += "SlippageMethod=1,SlippageContractAmount=0,"
			sCmd += "SlippageTradeAmount=0,SlippagePipsPerSide=0"
			ExecuteSqlCeCommand(cn, sCmd)

		Catch ex As Exception
			pmError.PexErrorLog.Write("Error performing Database Update Version 2.0.150: " + ex.Message)
		Finally
			cn.Close()
			cn.Dispose()
		End Try

	End Sub

End Class
