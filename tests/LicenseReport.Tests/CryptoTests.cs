/*
 * Checks Crypto and its license parsing. Keys from GenerateKeys must round-trip text, and cipher
 * from one instance must not come back as its plaintext from another. DecryptFromLicenseKey must
 * fall back to its defaults both for plain text and for cipher made under a separately generated
 * key pair. LogAnalytics.GetHash must give lowercase SHA-256 hex, and an empty string for null or
 * empty input.
 */
using System;
using System.Security.Cryptography;
using Xunit;

public class CryptoTests
{
    [Fact]
    public void GeneratedKeysRoundTrip()
    {
        var crypto = new Crypto();
        crypto.GenerateKeys();
        string cipher = crypto.EncryptData("2030-01-01;host;50;1");
        // Guards against EncryptData handing its input back unchanged, which would let the round
        // trip pass trivially.
        Assert.NotEqual("2030-01-01;host;50;1", cipher);
        Assert.Equal("2030-01-01;host;50;1", crypto.DecryptData(cipher));
    }

    [Fact]
    public void CipherForAnotherKeyPairDoesNotDecrypt()
    {
        var one = new Crypto();
        one.GenerateKeys();
        var other = new Crypto();
        other.GenerateKeys();
        // Mono's PKCS#1 v1.5 unpadding often lets a wrong key through, giving other text.
        string result;
        // Either outcome of a wrong key counts as a pass, whether it is an exception or different
        // text.
        try { result = other.DecryptData(one.EncryptData("secret")); } catch (CryptographicException) { result = null; }
        Assert.NotEqual("secret", result);
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void LicenseKeyThatCannotBeDecryptedGivesDefaults(bool wellFormed)
    {
        string key = "not a licence key";
        if (wellFormed)
        {
            var generated = new Crypto();
            generated.GenerateKeys();
            key = generated.EncryptData("2030-01-01;host;50;1");
        }

        var license = new Crypto.SmartScaleLicense().DecryptFromLicenseKey(key);

        Assert.Equal(5, license.WorkerCount);
        Assert.Equal("*", license.HostName);
        Assert.Equal(0, license.ReportToVendor);
        Assert.True(license.ValidTo > DateTime.UtcNow.AddYears(99));
    }

    [Fact]
    public void GetHashGivesSha256HexOrEmpty()
    {
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", LicenseReport.LogAnalytics.GetHash("abc"));
        Assert.Equal("", LicenseReport.LogAnalytics.GetHash(null));
        Assert.Equal("", LicenseReport.LogAnalytics.GetHash(""));
    }
}
