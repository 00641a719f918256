// Stand-in for the online registration service's client (a licence server). There is no such
// server here: every call that would register, unlock or import licences refuses. The data
// classes only carry what the program fills in, so a registration request can still be exported.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Threading.Tasks;

namespace Registration.PublicRegistration.Client.NetFramework
{
    public class ApiException : Exception
    {
        public ApiException(string message, int statusCode) : base(message) { StatusCode = statusCode; }
        public int StatusCode { get; }
    }

    public class Client
    {
        public Client(HttpClient httpClient) { }

        /// <summary>Always refuses: no registration service is reachable from this stand-in.</summary>
        public Task<ExtendedRegistration> RegisterAsync(ExtendedRegistration registration)
        {
            var refused = new TaskCompletionSource<ExtendedRegistration>();
            refused.SetException(new ApiException("The registration service refused the request (no registration service).", 503));
            return refused.Task;
        }
    }

    public class UnlockKeySeedValue
    {
        public string SeedName { get; set; }
        public string Value { get; set; }
    }

    public class SerialNumberRegistration
    {
        public string SerialNumber { get; set; }
        public Guid? LicenseTypeID { get; set; }
        public string Unlock { get; set; }
        public string Error { get; set; }
    }

    public class RegistrationAccountBase
    {
        public Guid? Id { get; set; }
        public Guid? RegistrantId { get; set; }
    }

    public class Registration
    {
        public Guid? Id { get; set; }
        public Guid? AccountID { get; set; }
        public Guid? BrandID { get; set; }
        public Guid? ProductID { get; set; }
        public Guid? VersionID { get; set; }
        public Guid? OperatingSystemId { get; set; }
        public RegistrationAccountBase Account { get; set; }
        public List<UnlockKeySeedValue> UnlockSeeds { get; set; }
        public List<SerialNumberRegistration> SerialNumbers { get; set; }
        public Dictionary<string, string> Errors { get; set; }
        public string Error { get; set; }
    }

    public class Contact
    {
        public Guid? Id { get; set; }
        public string Name { get; set; }
        public string Email { get; set; }
        public bool CanContactViaEmail { get; set; }
        public string Phone { get; set; }
        public string Phone2 { get; set; }
        public Guid? TypeId { get; set; }
        public bool Archived { get; set; }
        public string Language { get; set; }
        public Dictionary<string, string> Errors { get; set; } = new Dictionary<string, string>();
    }

    public class Address
    {
        public Guid? Id { get; set; }
        public string Street { get; set; }
        public string City { get; set; }
        public string Province_State { get; set; }
        public string Postal_Zip { get; set; }
        public string CountryCode { get; set; }
    }

    public class Registrant
    {
        public Guid? Id { get; set; }
        public Guid? ContactID { get; set; }
        public Guid? AddressID { get; set; }
        public Guid? ClientTypeID { get; set; }
        public string Name { get; set; }
        public string DealerName { get; set; }
        public Contact Contact { get; set; }
        public Address Address { get; set; }
    }

    public class ExtendedRegistration
    {
        public Registration Registration { get; set; }
        public Registrant Registrant { get; set; }
        public string CertificateSigningResponse { get; set; }

        /// <summary>The registration request as JSON, for the service's offline form.</summary>
        public string ToJSON()
        {
            using (var ms = new MemoryStream())
            {
                new DataContractJsonSerializer(typeof(ExtendedRegistration)).WriteObject(ms, this);
                return Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        /// <summary>Always refuses: a completion file is the service's signed answer, which this stand-in cannot verify.</summary>
        public static ExtendedRegistration GetExtendedRegistration(byte[] fileContent) =>
            throw new ArgumentException("The registration completion file was refused (no registration service to verify it).");
    }

    public class ImportLicense
    {
        public Guid LicenseID { get; set; }
        public string SerialNumber { get; set; }
    }

    public class LicenseFile
    {
        public DateTime? ExpirationDate { get; set; }
        public List<ImportLicense> Licenses { get; set; }

        /// <summary>Always refuses: a licence file is issued by the service, which this stand-in cannot verify.</summary>
        public static LicenseFile GetLicenseFile(byte[] fileContent) =>
            throw new ArgumentException("The licence file was refused (no registration service to verify it).");
    }
}
