/*
 * Tests tax identification numbers and bank codes: European VAT numbers against the company's
 * country, Spanish personal and company numbers and country patterns for other EU prefixes. It
 * also covers IBAN validation and check-digit calculation by the ISO 13616 mod-97 rule, and BIC
 * length and country checks. The VAT validators either throw HandledException or return a bool,
 * while the bank validators return an error message, with null meaning valid.
 */
using System;
using Welvitia.Core.Configuration;
using Welvitia.Core.Exceptions;
using Xunit;
using static Welvitia.Core.Configuration.UtilsBanks;
using static Welvitia.Core.Configuration.UtilsVATNumbers;

namespace Welvitia.Core.Documents.Tests
{
	public class VatAndBankTests
	{
		[Fact]
		public void ValidateCountryAndVATNumber_SpanishCompany()
		{
			// A58818501: doubled odd digits 5,8,8,0 -> 1+7+7+0 = 15, even digits 8+1+5 = 14, (10 - 29 % 10) % 10 = 1.
			ValidateCountryAndVATNumberEuropean("ES", "ES", "A58818501");
			// Changing only the final check digit must fail.
			Assert.Throws<HandledException>(() => ValidateCountryAndVATNumberEuropean("ES", "ES", "A58818502"));
			// When the company's country is given, a number that carries its own country prefix is
			// rejected.
			Assert.Throws<HandledException>(() => ValidateCountryAndVATNumberEuropean("ES", "ES", "ESA58818501"));
			// Without the company's country the number must carry an EU prefix.
			ValidateCountryAndVATNumberEuropean("ES", null, "FR12345678901");
			Assert.Throws<HandledException>(() => ValidateCountryAndVATNumberEuropean("ES", null, "12345678Z"));
			// A country outside the EU is rejected.
			Assert.Throws<HandledException>(() => ValidateCountryAndVATNumberEuropean("US", "US", "123456789"));
		}

		[Fact]
		public void SpanishNIF_PersonAndCompanyChecks()
		{
			// 12345678 % 23 = 14 -> Z; NIE X1234567: 01234567 % 23 = 19 -> L.
			Assert.True(ValidateVATNumberSpanish("12345678Z"));
			// Hyphens in the X-prefixed form are accepted.
			Assert.True(ValidateVATNumberSpanish("X-1234567-L"));
			Assert.False(ValidateVATNumberSpanish("12345678A"));
			// A company number is not treated as a person's number.
			Assert.False(IsVATNumberSpanishForPerson("A58818501"));
			// Q2826000: 4+4+0+0 + 8+6+0 = 22 -> 8 -> letter H for Q entities.
			Assert.True(ValidateVATNumberSpanish("Q2826000H"));
			Assert.False(ValidateVATNumberSpanish("Q28260008"));
			// G entities may end in the digit or the letter.
			Assert.True(ValidateVATNumberSpanish("G2826000H") && ValidateVATNumberSpanish("G28260008"));
			Assert.False(ValidateVATNumberSpanishForCompany("I58818501"));
			Assert.False(ValidateVATNumberSpanishForCompany("A5881850"));
		}

		[Fact]
		public void ValidateVATNumberEuropean_CountryPatterns()
		{
			Assert.True(ValidateVATNumberEuropean("DE123456789"));
			// A German number starting with 0 is rejected.
			Assert.False(ValidateVATNumberEuropean("DE012345678"));
			Assert.True(ValidateVATNumberEuropean("EL123456789"));
			// The EL prefix used for Greek VAT numbers maps to the ISO country code GR.
			Assert.Equal("GR", CountryCodeFromVATNumberEuropean("EL123456789"));
			Assert.True(ValidateVATNumberEuropean("NL123456789B01"));
			Assert.False(ValidateVATNumberEuropean("US123456789"));
		}

		[Fact]
		public void ValidateIBAN_Mod97()
		{
			// Spaces are ignored; a valid IBAN returns null, and each error returns a resource
			// message.
			Assert.Null(ValidateIBAN("ES91 2100 0418 4502 0005 1332"));
			// The check-digit message names the correct country and digits, ES91.
			Assert.Equal(string.Format(Properties.Resources.ValidateIBAN_InvalidDigitControl, "ES91"), ValidateIBAN("ES0021000418450200051332"));
			Assert.Equal(Properties.Resources.ValidateIBAN_InvalidLength, ValidateIBAN("ES9"));
			Assert.Equal(Properties.Resources.ValidateIBAN_InvalidFormat, ValidateIBAN("ESXX21000418450200051332"));
			// A digit in the country part is reported as an invalid country.
			Assert.Equal(Properties.Resources.ValidateIBAN_InvalidCountry, ValidateIBAN("1S9121000418450200051332"));
		}

		[Fact]
		public void CalculateIBAN_RecomputesCheckDigits()
		{
			// The 00 placeholder is replaced by the computed digits: 98 minus the mod-97 remainder
			// of the rearranged number.
			Assert.Equal("ES9121000418450200051332", CalculateIBAN("ES0021000418450200051332"));
		}

		[Fact]
		public void CalculateIBAN_LongIBAN()
		{
			// 31 characters give a numeric form of 45 digits, more than two 18-digit pieces.
			Assert.Equal("MT84MALT011000012345MTLCAST001S", CalculateIBAN("MT00MALT011000012345MTLCAST001S"));
			Assert.Null(ValidateIBAN("MT84MALT011000012345MTLCAST001S"));
		}

		[Fact]
		public void ValidateBIC_LengthAndCountry()
		{
			// An 11-character BIC passes and six characters fail on length. The 8-character
			// CAIX1SBB gets past the length check but fails on the digit in the country position.
			Assert.Null(ValidateBIC("CAIXESBBXXX"));
			Assert.Equal(Properties.Resources.ValidateBIC_InvalidLength, ValidateBIC("CAIXES"));
			Assert.Equal(Properties.Resources.ValidateBIC_InvalidCountry, ValidateBIC("CAIX1SBB"));
		}
	}
}
