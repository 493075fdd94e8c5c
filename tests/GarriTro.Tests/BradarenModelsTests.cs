/*
 * Checks how a DocumentoPassivo built from sample XML is mapped by FPHEAD.ToEntity and the
 * ToEntities methods of FPIIVA, FPSCAD and FPRITE, and how ARKNFD.UpdateEntityFrom writes an
 * SdiDocumentoAttivo status. Some tests save through Salva and read back in a new context, so they
 * also prove the rows fit the database; others only inspect unsaved entities. Variants are made by
 * string replacement on fpr12.xml and fsm10.xml, so each replacement must match text that is in
 * those files.
 */
using PRIRORIO.BradarenModels;
using PRIRORIO.Enums;
using PRIRORIO.Shared;
using System;
using System.Linq;
using Xunit;

namespace GarriTro.Tests
{
	public class BradarenModelsTests
	{
		/// <summary>
		/// Adds the header and all child rows to one context and saves once, so a problem in any
		/// row fails the whole save; the context is disposed before the tests read back, so the
		/// reads come from the database, not from tracked entities.
		/// </summary>
		static void Salva(DocumentoPassivo Doc)
		{
			using (var db = TestSupport.Db())
			{
				db.FPHEAD.Add(FPHEAD.ToEntity(db, Doc));
				db.FPIIVA.AddRange(FPIIVA.ToEntities(db, Doc));
				db.FPSCAD.AddRange(FPSCAD.ToEntities(db, Doc));
				db.FPRITE.AddRange(FPRITE.ToEntities(db, Doc));
				db.SaveChanges();
			}
		}

		[Fact]
		public void OrdinaryInvoice_MapsToRowsThatSaveAndReadBack()
		{
			var doc = TestSupport.Documento(TestSupport.Xml("fpr12.xml"));
			Salva(doc);

			using (var db = TestSupport.Db())
			{
				string id = doc.Documento_id.ToString();
				// The header key is the document id as a string; child rows point to it through
				// IDHEADIIVA, IDHEADSCAD and IDHEADRITE.
				FPHEAD head = db.FPHEAD.Single(m => m.IDHEAD == id);
				Assert.Equal(177.00m, head.IMPORTODOCHEAD);
				Assert.Equal("09876543210", head.CODICECESSHEAD);
				Assert.Equal(TestSupport.JulianDate(2026, 11, 30), head.DATAHEAD);
				Assert.Equal(TestSupport.JulianDate(2026, 12, 1), head.NUMERO1HEAD);
				Assert.Equal("RF01MI              123456SULN", head.LIBERO1HEAD);
				// Only the stored length, 80 characters, is checked here, not the text of the
				// name.
				Assert.Equal(80, head.DENOMINAZIONEHEAD.Length);
				Assert.Equal("Via Roma, 1", head.INDIRIZZOHEAD);
				Assert.Equal("RT02", head.TIPORITENUTAHEAD);
				Assert.Equal(10.00m, head.IMPORTORITENUTAHEAD);
				// The PDF link is stored split into a scheme-and-host part and a path-with-query
				// part that carries the document id.
				Assert.Equal("https://portale.example:8443", head.HOSTHEAD);
				Assert.Equal("/Pdf/Get?id=" + id, head.PATHANDQUERYHEAD);
				Assert.Equal("123456789", head.VENTI1HEAD);
				// A freshly mapped header starts as PRIRORIO_DaAggiornare with AGGIORNAMENTOHEAD
				// 1, the DaAggiornare value of enmStatoAggiornamentoDocumento.
				Assert.Equal(enmStatoDocumentoPassivoBradaren.PRIRORIO_DaAggiornare, head.enmStatoBradaren);
				Assert.Equal(1, head.AGGIORNAMENTOHEAD);

				// Ordering by rate descending gives the rows a fixed order to compare the arrays
				// against.
				var iva = db.FPIIVA.Where(m => m.IDHEADIIVA == id).OrderByDescending(m => m.ALIQUOTAIIVA).ToList();
				// The figures agree with the header: 100.00 + 50.00 taxable plus 22.00 + 5.00 tax
				// is the 177.00 in IMPORTODOCHEAD.
				Assert.Equal(new[] { 22.00m, 10.00m }, iva.Select(m => m.ALIQUOTAIIVA));
				Assert.Equal(new[] { 100.00m, 50.00m }, iva.Select(m => m.IMPONIBILEIIVA));
				Assert.Equal(new[] { 22.00m, 5.00m }, iva.Select(m => m.IMPOSTAIIVA));
				Assert.Equal("I", iva[0].ESIGIBILITAIIVA);

				var scad = db.FPSCAD.Where(m => m.IDHEADSCAD == id).OrderBy(m => m.DATASCADENZAPAGSCAD).ToList();
				// The two instalments, 100.00 and 77.00, also add up to the 177.00 total.
				Assert.Equal(new[] { 100.00m, 77.00m }, scad.Select(m => m.IMPORTOPAGSCAD));
				Assert.Equal(TestSupport.JulianDate(2026, 12, 31), scad[0].DATASCADENZAPAGSCAD);
				Assert.Equal("IT60X0542811101000000123456", scad[0].IBANSCAD);

				// With a single withholding there is exactly one FPRITE row and the header carries
				// its type and amount; compare the two-withholding test below.
				FPRITE rite = db.FPRITE.Single(m => m.IDHEADRITE == id);
				Assert.Equal("RT02", rite.TIPORITENUTARITE);
				Assert.Equal(20.00m, rite.ALIQRITENUTARITE);
			}
		}

		[Fact]
		public void Fpa12Invoice_TakesTheOrdinaryPath()
		{
			// Only the format code changes, so the FPA12 document must yield the same figures and
			// row counts as FPR12; nothing is saved here.
			var doc = TestSupport.Documento(TestSupport.Xml("fpr12.xml").Replace(">FPR12<", ">FPA12<"));
			using (var db = TestSupport.Db())
			{
				Assert.Equal(177.00m, FPHEAD.ToEntity(db, doc).IMPORTODOCHEAD);
				Assert.Equal("09876543210", FPHEAD.ToEntity(db, doc).CODICECESSHEAD);
				Assert.Equal(2, FPIIVA.ToEntities(db, doc).Count);
				Assert.Equal(2, FPSCAD.ToEntities(db, doc).Count);
				Assert.Single(FPRITE.ToEntities(db, doc));
			}
		}

		[Fact]
		public void SimplifiedInvoice_GroupsVatByRateAndSplitsItOutWhereImpostaIsZero()
		{
			// The simplified sample gives two rate rows whose sum matches the header, 100.00 +
			// 22.00 + 10.00 + 0.40 = 132.40, and no FPSCAD rows.
			var doc = TestSupport.Documento(TestSupport.Xml("fsm10.xml"));
			Salva(doc);

			using (var db = TestSupport.Db())
			{
				string id = doc.Documento_id.ToString();
				FPHEAD head = db.FPHEAD.Single(m => m.IDHEAD == id);
				Assert.Equal(132.40m, head.IMPORTODOCHEAD);
				Assert.Equal("09876543210", head.CODICECESSHEAD);
				Assert.Equal("Bar Esempio", head.DENOMINAZIONEHEAD);
				Assert.StartsWith("RF01", head.LIBERO1HEAD);

				var iva = db.FPIIVA.Where(m => m.IDHEADIIVA == id).OrderByDescending(m => m.ALIQUOTAIIVA).ToList();
				Assert.Equal(new[] { 22.00m, 4.00m }, iva.Select(m => m.ALIQUOTAIIVA));
				Assert.Equal(new[] { 100.00m, 10.00m }, iva.Select(m => m.IMPONIBILEIIVA));
				Assert.Equal(new[] { 22.00m, 0.40m }, iva.Select(m => m.IMPOSTAIIVA));
				Assert.Empty(db.FPSCAD.Where(m => m.IDHEADSCAD == id));
			}
		}

		[Fact]
		public void CreditNotes_ArePositiveExceptForTheListedCustomers()
		{
			// Replace changes every occurrence, so each figure written as >100.00< anywhere in the
			// sample is negated along with the totals.
			string td04 = TestSupport.Xml("fpr12.xml").Replace(">TD01<", ">TD04<").Replace(">177.00<", ">-177.00<")
				.Replace(">100.00<", ">-100.00<").Replace(">22.00</Imposta>", ">-22.00</Imposta>");
			using (var db = TestSupport.Db())
			{
				var doc = TestSupport.Documento(td04);
				// With the sample's own CODICECESSHEAD the credit note is stored with positive
				// signs: -177.00 becomes 177.00 and every taxable, tax and instalment amount is
				// above zero.
				Assert.Equal(177.00m, FPHEAD.ToEntity(db, doc).IMPORTODOCHEAD);
				Assert.All(FPIIVA.ToEntities(db, doc), m => Assert.True(m.IMPONIBILEIIVA > 0 && m.IMPOSTAIIVA > 0));
				Assert.All(FPSCAD.ToEntities(db, doc), m => Assert.True(m.IMPORTOPAGSCAD > 0));

				// With this code in its place the negative signs are kept: the header stays
				// -177.00 and at least one taxable amount is below zero.
				var listed = TestSupport.Documento(td04.Replace(">09876543210<", ">00225500131<"));
				Assert.Equal(-177.00m, FPHEAD.ToEntity(db, listed).IMPORTODOCHEAD);
				Assert.Contains(FPIIVA.ToEntities(db, listed), m => m.IMPONIBILEIIVA < 0);

				// In the simplified variant only the 61.00 figure is negated; the header is
				// expected at 111.60 and all rate rows stay positive.
				string td08 = TestSupport.Xml("fsm10.xml").Replace(">TD07<", ">TD08<").Replace(">61.00<", ">-61.00<");
				var semplificata = TestSupport.Documento(td08);
				Assert.Equal(111.60m, FPHEAD.ToEntity(db, semplificata).IMPORTODOCHEAD);
				Assert.All(FPIIVA.ToEntities(db, semplificata), m => Assert.True(m.IMPONIBILEIIVA > 0));
			}
		}

		[Fact]
		public void TwoWithholdings_BlankTheHeaderAndGiveTwoRows()
		{
			// Inserts a second DatiRitenuta before ImportoTotaleDocumento, so the document carries
			// RT02 from the sample and RT04.
			string xml = TestSupport.Xml("fpr12.xml").Replace("<ImportoTotaleDocumento>",
				"<DatiRitenuta><TipoRitenuta>RT04</TipoRitenuta><ImportoRitenuta>2.00</ImportoRitenuta><AliquotaRitenuta>4.00</AliquotaRitenuta><CausalePagamento>A</CausalePagamento></DatiRitenuta><ImportoTotaleDocumento>");
			var doc = TestSupport.Documento(xml);
			using (var db = TestSupport.Db())
			{
				FPHEAD head = FPHEAD.ToEntity(db, doc);
				// With two withholdings the header gets a single blank as type and zero as amount,
				// while FPRITE keeps one row each, RT02 then RT04.
				Assert.Equal(" ", head.TIPORITENUTAHEAD);
				Assert.Equal(0m, head.IMPORTORITENUTAHEAD);
				Assert.Equal(new[] { "RT02", "RT04" }, FPRITE.ToEntities(db, doc).Select(m => m.TIPORITENUTARITE));
			}
		}

		[Fact]
		public void Arknfd_UpdateEntityFromThenSaveChanges()
		{
			// db.Test() is read before and after adding a fresh ARKNFD row: the new row adds one
			// to it, and UpdateEntityFrom followed by SaveChanges brings it back to the starting
			// value.
			int daElaborare;
			using (var db = TestSupport.Db()) daElaborare = db.Test();
			string nome = TestSupport.NuovoArknfd();
			using (var db = TestSupport.Db())
			{
				Assert.Equal(daElaborare + 1, db.Test());

				// Errore_Descrizione is 300 characters; the check below expects the stored text to
				// be cut to the column's maximum length.
				var stato = new SdiDocumentoAttivo
				{
					NomeFile = nome,
					Data_Elaborazione_Fine = new DateTime(2026, 12, 2, 10, 20, 30),
					Data_InvioSDI = new DateTime(2026, 12, 1, 8, 0, 0),
					enmStatoElaborazione = enmStatoElaborazioneDocumento.Elaborato,
					enmStatoTrasmissione = enmStatoTrasmissioneDocumentoAttivo.SDI_ConsegnatoAlClientePR,
					InErrore = true,
					Errore_Descrizione = new string('e', 300),
					PublicPdfLink = "https://portale.example/Pdf/Attivo?f=" + nome
				};
				db.ARKNFD.Single(m => m.NOMEFILENFD == nome).UpdateEntityFrom(db, stato);
				db.SaveChanges();
				Assert.Equal(daElaborare, db.Test());
			}
			using (var db = TestSupport.Db())
			{
				ARKNFD row = db.ARKNFD.Single(m => m.NOMEFILENFD == nome);
				// Enum values and the error flag are stored as numbers, true becoming 1; the date
				// of Data_Elaborazione_Fine becomes a JulianDate number and its time of day the
				// six-digit string.
				Assert.Equal(9, row.STATOELABORAZIONENFD);
				Assert.Equal(TestSupport.JulianDate(2026, 12, 2), row.DATAELABORAZIONENFD);
				Assert.Equal("102030", row.TIMEELABORAZIONENFD);
				Assert.Equal(102, row.STATOTRASMISSIONENFD);
				Assert.Equal(0, row.DATAINTERMEDIARIONFD);
				Assert.Equal(1, row.ERRORENFD);
				Assert.Equal(db.GetMaxLength<string>("ARKNFD", () => row.DESCRERRORENFD), row.DESCRERRORENFD.Length);
				// PublicPdfLink is split into HOSTNFD and PATHANDQUERYNFD, as for FPHEAD.
				Assert.Equal("https://portale.example", row.HOSTNFD);
				Assert.Equal("/Pdf/Attivo?f=" + nome, row.PATHANDQUERYNFD);
			}
		}

		[Fact]
		public void GetMaxLength_ReadsTheModel()
		{
			using (var db = TestSupport.Db())
			{
				var head = new FPHEAD();
				// GetMaxLength reads column lengths from the model by table name and property
				// expression; an unknown table name gives null instead of throwing.
				Assert.Equal(36, db.GetMaxLength<string>("FPHEAD", () => head.IDPORTALEHEAD));
				Assert.Equal(30, db.GetMaxLength<string>("FPHEAD", () => head.LIBERO1HEAD));
				Assert.Null(db.GetMaxLength<string>("NOTABLE", () => head.LIBERO1HEAD));
			}
		}
	}
}
