/*
 * Checks the enum extension helpers and DocumentoPassivo against fixed expectations. Localized
 * texts come from resource entries, and the member name comes back when there is no entry. Numeric
 * values come from the enum itself. The DocumentoPassivo tests load sample invoices from the Data
 * folder through TestSupport.Xml. They check the format read from the header and the totals
 * computed from the body of an ordinary and of a simplified invoice.
 */
using PRIRORIO.Enums;
using PRIRORIO.Shared;
using PRIRORIO.Shared.Code;
using System;
using Xunit;

namespace GarriTro.Tests
{
	public class EnumsExtensionsTests
	{
		[Fact]
		public void Localize_ReadsTheResourceTextAndFallsBackToTheMemberName()
		{
			Assert.Equal("Nota di credito", enmTipoDocumentoSdi.TD04.Localize());
			Assert.Equal("Sì", enmBoolean.True.Localize());
			// No entry for Metro, nor for the bare member name: the name itself, with arguments ignored.
			Assert.Equal("Metro", enmThemes.Metro.Localize("x"));
		}

		[Fact]
		public void DescriptionShortAbbreviation_WithoutOwnEntryGiveTheLocalizedText()
		{
			// The three calls expect the same text that Localize gives for TD04, so each falls
			// back to the localized text when it has no entry of its own.
			Assert.Equal("Nota di credito", enmTipoDocumentoSdi.TD04.Description());
			Assert.Equal("Nota di credito", enmTipoDocumentoSdi.TD04.Short());
			Assert.Equal("Nota di credito", enmTipoDocumentoSdi.TD04.Abbreviation());
			Assert.Equal("Metro", enmThemes.Metro.Description());
		}

		[Fact]
		public void IconClass_ReadsTheEntryOrGivesTheKey()
		{
			Assert.Equal("fa-check", enmBoolean.True.IconClass());
			// With no entry, IconClass gives back the resource key itself, built from the enum
			// type name, the member name and the IconClass suffix.
			Assert.Equal("enmThemes_Material_IconClass", enmThemes.Material.IconClass());
		}

		[Fact]
		public void GetLocalizeAndGetIconClass_WorkFromAMemberNameString()
		{
			Assert.Equal("Fattura di acquisto intracomunitario beni", EnumsExtensions.GetLocalize(typeof(enmTipoDocumentoSdi), "TD10"));
			// The string forms take the enum type and a member name, and a name that is not a
			// member comes back unchanged.
			Assert.Equal("Sconosciuto", EnumsExtensions.GetLocalize(typeof(enmTipoDocumentoSdi), "Sconosciuto"));
			Assert.Equal("fa-times", EnumsExtensions.GetIconClass(typeof(enmBoolean), "False"));
			Assert.Equal("enmThemes_Metro_IconClass", EnumsExtensions.GetIconClass(typeof(enmThemes), "Metro"));
		}

		[Fact]
		public void ToValueAndValue_GiveTheNumber()
		{
			Assert.Equal(107, enmStatoTrasmissioneDocumentoAttivo.SDI_DecorrenzaTermini.ToValue());
			// ToValue of a null Enum gives null rather than throwing.
			Assert.Null(((Enum)null).ToValue());
			Assert.Equal(7, enmStatoDocumentoPassivoBradaren.BRADAREN_Contabilizzata.Value());
		}
	}

	public class DocumentoPassivoTests
	{
		[Fact]
		public void GetFormatoTrasmissioneSdi_ReadsTheFormatFromTheXml()
		{
			// The format is read from the XML of each sample: the FPR12 sample gives the ordinary
			// format and the FSM10 sample the simplified one.
			Assert.Equal(enmFormatoTrasmissioneSdi.FPR12, new DocumentoPassivo { Xml = TestSupport.Xml("fpr12.xml") }.GetFormatoTrasmissioneSdi());
			Assert.Equal(enmFormatoTrasmissioneSdi.FSM10, new DocumentoPassivo { Xml = TestSupport.Xml("fsm10.xml") }.GetFormatoTrasmissioneSdi());
		}

		[Fact]
		public void GetFormatoTrasmissioneSdi_ThrowsOnAnUnknownFormatOrAMissingNode()
		{
			// A format text that is not a member gives ArgumentException, while a header without
			// the format node gives NullReferenceException instead.
			Assert.Throws<ArgumentException>(() => new DocumentoPassivo { Xml = TestSupport.Xml("fpr12.xml").Replace(">FPR12<", ">FPX99<") }.GetFormatoTrasmissioneSdi());
			Assert.Throws<NullReferenceException>(() => new DocumentoPassivo { Xml = "<a><FatturaElettronicaHeader/></a>" }.GetFormatoTrasmissioneSdi());
		}

		[Fact]
		public void RiferimentoRegistrazione_JoinsTheThreeParts()
		{
			Assert.Equal("2026 E 15", new DocumentoPassivo { Registrazione_Esercizio = "2026", Registrazione_Reparto = "E", Registrazione_Numero = "15" }.RiferimentoRegistrazione());
			// The three registration parts are joined with single spaces, so with none of them set
			// the result is only the two separators.
			Assert.Equal("  ", new DocumentoPassivo().RiferimentoRegistrazione());
		}

		[Fact]
		public void Utility_TotalsOfOrdinaryAndSimplifiedInvoices()
		{
			var ordinaria = PRIRORIO.Shared.Code.Xml.LoadXml(TestSupport.Xml("fpr12.xml"));
			// For the ordinary sample the total 177.00 is the taxable 150.00 plus the tax 27.00;
			// the last two are computed from the FatturaElettronicaBody node rather than from the
			// whole document.
			Assert.Equal(177.00m, Utility.CalcolaTotaleDocumento_Ordinaria(ordinaria));
			var body = ordinaria.DocumentElement.SelectSingleNode("FatturaElettronicaBody");
			Assert.Equal(150.00m, Utility.CalcolaImponibileDocumento_Ordinaria(body));
			Assert.Equal(27.00m, Utility.CalcolaImpostaDocumento_Ordinaria(body));

			var semplificata = PRIRORIO.Shared.Code.Xml.LoadXml(TestSupport.Xml("fsm10.xml"));
			// The simplified sample uses the same pair of calls: 132.40 for the whole document and
			// 121.00 for the taxable amount of its body.
			Assert.Equal(132.40m, Utility.CalcolaTotaleDocumento_Semplificata(semplificata));
			Assert.Equal(121.00m, Utility.CalcolaImponibileDocumento_Semplificata(semplificata.DocumentElement.SelectSingleNode("FatturaElettronicaBody")));
		}
	}
}
