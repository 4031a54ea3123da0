/*
 * Tests helpers of the SPA layer: AppSettings reading and writing, the captcha code and image, and
 * the currency symbol lookup of MMSDataService.
 */
using System.Linq;
using RENVATEC.Service;
using RENVATEC.Spa.Helper;
using Xunit;

namespace RENVATECSpaControllers.Tests
{
    public class HelperTests
    {
        [Fact]
        public void ASettingWrittenIsReadBackAndANewKeyIsAdded()
        {
            // A new GUID on every run means a value left in the settings by an earlier run cannot
            // make the read pass.
            string value = System.Guid.NewGuid().ToString();
            AppSettings.SetAppSetting("QDASEnabled", "false");
            AppSettings.SetAppSetting("TestKey", value);
            Assert.Equal("false", AppSettings.GetAppSetting("QDASEnabled"));
            Assert.Equal(value, AppSettings.GetAppSetting("TestKey"));
            // A key that was never written reads as null.
            Assert.Null(AppSettings.GetAppSetting("NeverSet"));
        }

        [Fact]
        public void TheCaptchaIsARandomCodeOfTheLengthAskedAndAPngOfIt()
        {
            var validateCode = new ValidateCode();
            string code = validateCode.CreateValidateCode(5);
            Assert.Equal(5, code.Length);
            Assert.DoesNotContain(code, c => "0O1Il".Contains(c));
            byte[] png = validateCode.CreateValidateGraphic(code);
            // These four bytes start the PNG signature.
            Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, png.Take(4));
        }

        [Fact]
        public void ACurrencyCodeGivesItsSymbolAndAnUnknownOneItself()
        {
            // The currency mapping works with null passed to the constructor.
            var service = new MMSDataService(null);
            Assert.Equal("€", service.CurrencyCodeMapper("EUR"));
            Assert.Equal("XQZ", service.CurrencyCodeMapper("XQZ"));
            // Null maps to an empty string rather than throwing.
            Assert.Equal("", service.CurrencyCodeMapper(null));
        }
    }
}
