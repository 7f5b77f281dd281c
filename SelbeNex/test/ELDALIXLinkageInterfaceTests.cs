/*
 * Exercises the web service's HTTP routes end to end through one SelbeNexHost fixture, which xUnit
 * shares across every test in the class. Most lookups go through BothPaths. Its first request
 * sends an empty tkey to take the card path and must return code "0" with the officer's PID and
 * CID. Its second request replays the returned tKEY with those IDs and must get the same key back.
 * Tests that change SCAPI_CARD_FILE or SCAPI_PIN_ENTRY restore them in finally so later tests on
 * the shared host are unaffected. Other cases cover encryption round trips, card reading, and the
 * codes for an unknown target, a key that was never issued, a key without officer IDs and a
 * missing tkey.
 */
using System;
using System.IO;
using Newtonsoft.Json.Linq;
using Xunit;

namespace SelbeNex.Tests
{
    /// <summary>
    /// SelbeNex's routes through its module and classes, the card and AMI stand-ins and the
    /// interchange stand-in. Each lookup runs on both paths: the officer's card (empty tkey), then
    /// the TKEY and officer IDs that came back.
    /// </summary>
    public class ELDALIXLinkageInterfaceTests : IClassFixture<SelbeNexHost>
    {
        /// <summary>
        /// The officer identifiers the card path must report; the second path sends them back with
        /// the key.
        /// </summary>
        const string OfficerPID = "1101700230701";
        const string OfficerCID = "0100ABCD12345678";
        /// <summary>
        /// The person most lookups ask about, sent as the data parameter.
        /// </summary>
        const string TargetPID = "3100200145672";
        private readonly SelbeNexHost selbeNex;

        public ELDALIXLinkageInterfaceTests(SelbeNexHost host) { selbeNex = host; }

        /// <summary>The route on the card path, then again with the TKEY it returned.</summary>
        private JObject[] BothPaths(string route, string query)
        {
            // A tkey parameter with nothing after it selects the card path; the query must come
            // without a leading "?" because one is added here.
            JObject byCard = selbeNex.GetJson(route + "?" + query + "&tkey=");
            Assert.Equal("0", (string)byCard["code"]);
            Assert.Equal(OfficerPID, (string)byCard["officerPID"]);
            Assert.Equal(OfficerCID, (string)byCard["officerCID"]);
            // The tKEY from the first response is joined into the URL unescaped, together with
            // both officer IDs, to take the key path.
            JObject byKey = selbeNex.GetJson(route + "?" + query + "&tkey=" + byCard["tKEY"] + "&officerpid=" + OfficerPID + "&officercid=" + OfficerCID);
            Assert.Equal("0", (string)byKey["code"]);
            // The key path must echo the same tKEY it was given.
            Assert.Equal((string)byCard["tKEY"], (string)byKey["tKEY"]);
            // Returns both responses in order, so each caller applies identical field checks to
            // the card-path and key-path results.
            return new[] { byCard, byKey };
        }

        [Fact]
        public void RootAnswers()
        {
            Assert.Equal("Linkage Center Web service Hosting", selbeNex.Get("/"));
        }

        [Fact]
        public void EncryptionRoundTrips()
        {
            // Encrypt must change the text and Decrypt must restore it; the second check uses Thai
            // text so multibyte characters also survive the round trip.
            string encrypted = clsEncryption.Encrypt("officer 1101700230701");
            Assert.NotEqual("officer 1101700230701", encrypted);
            Assert.Equal("officer 1101700230701", clsEncryption.Decrypt(encrypted));
            Assert.Equal("สมชาย ใจดี", clsEncryption.Decrypt(clsEncryption.Encrypt("สมชาย ใจดี")));
        }

        [Fact]
        public void ReadCardGivesTheCardHolderAndWritesThePhoto()
        {
            // Deletes the photo first, so the length check reads a file written by this request
            // rather than one left from an earlier run.
            File.Delete("/tmp/pimage.jpg");
            // /readcard answers with a JSON array; only its first element is checked.
            JObject card = (JObject)JArray.Parse(selbeNex.Get("/readcard"))[0];

            Assert.Equal("0", (string)card["errorCode"]);
            Assert.Equal(OfficerPID, (string)card["pID"]);
            Assert.Equal("Somchai", (string)card["tHFirstName"]);
            Assert.Equal("ชาย", (string)card["gender"]);
            Assert.Equal("Bangkok", (string)card["address8"]);
            Assert.Equal("/tmp/pimage.jpg", (string)card["imageFileName"]);
            // The written photo must have exactly 5118 bytes.
            Assert.Equal(5118, new FileInfo("/tmp/pimage.jpg").Length);
        }

        [Fact]
        public void ReadCardWithoutACardGivesTheFailedStep()
        {
            // Points the card library at a missing card file, so reading fails at the
            // reader-listing step and the message names that step.
            Environment.SetEnvironmentVariable("SCAPI_CARD_FILE", "/nonexistent/card.txt");
            try
            {
                JObject card = (JObject)JArray.Parse(selbeNex.Get("/readcard"))[0];
                Assert.Equal("1", (string)card["errorCode"]);
                Assert.Equal("Error step : 5: List_Reader : SCAPI error : NO CARD PRESENT", (string)card["message"]);
                // On failure no photo is written and the file name comes back empty.
                Assert.Equal("", (string)card["imageFileName"]);
            }
            finally { Environment.SetEnvironmentVariable("SCAPI_CARD_FILE", null); }
        }

        [Fact]
        public void PersonInformationOnBothPaths()
        {
            foreach (JObject person in BothPaths("/linkagepersoninformation", "data=" + TargetPID))
            {
                Assert.Equal("สมหญิง", (string)person["firstName"]);
                Assert.Equal("03/11/2522", (string)person["dateofbirth"]);
                Assert.Equal("สุรวงศ์", (string)person["road"]);
            }
        }

        [Fact]
        public void PersonInformationByNameStepsThroughTheMatchesOnBothPaths()
        {
            // The Thai names are escaped with Uri.EscapeDataString so they travel as
            // percent-encoded UTF-8.
            string name = "firstname=" + Uri.EscapeDataString("สมชาย") + "&lastname=" + Uri.EscapeDataString("ใจดี");
            // recordnumber picks one match: 1 gives the officer, 2 gives the second of the two
            // matches (totalRecord "2") on both paths.
            Assert.Equal(OfficerPID, (string)selbeNex.GetJson("/linkagepersoninformationbyname?" + name + "&recordnumber=1&tkey=")["pid"]);
            foreach (JObject person in BothPaths("/linkagepersoninformationbyname", name + "&recordnumber=2"))
            {
                Assert.Equal("1409900011223", (string)person["pid"]);
                Assert.Equal("2", (string)person["totalRecord"]);
            }
        }

        [Fact]
        public void HouseInformationOnBothPaths()
        {
            foreach (JObject house in BothPaths("/linkagehouseinformation", "data=" + TargetPID))
            {
                Assert.Equal("10010012345", (string)house["houseID"]);
                Assert.Equal("กรุงเทพมหานคร", (string)house["province"]);
            }
        }

        [Fact]
        public void PersonInHouseOnBothPaths()
        {
            foreach (JObject house in BothPaths("/linkagepersoninhouse", "data=" + TargetPID))
            {
                Assert.Equal("2", (string)house["total"]);
                Assert.Equal(OfficerPID, (string)house["personalInHouseList"][0]["personalID"]);
            }
        }

        [Fact]
        public void DocumentRequestForPIDOnBothPaths()
        {
            foreach (JObject documents in BothPaths("/linkagedocumentrequestforpid", "data=" + OfficerPID))
            {
                Assert.Equal(2, ((JArray)documents["item"]).Count);
                Assert.Equal("100420190000123", (string)documents["item"][0]["documentNumber"]);
            }
        }

        [Fact]
        public void PersonImageByDocumentNumberOnBothPaths()
        {
            // The expected image is the base64 of the file under stubs/data named after the PID;
            // the route must return exactly those bytes.
            byte[] photo = File.ReadAllBytes(Path.Combine(SelbeNexHost.Root, "stubs", "data", OfficerPID + ".jpg"));
            foreach (JObject image in BothPaths("/linkagepersonimage", "data=" + OfficerPID + "&IDRequestDocumentNumber=100420230000456"))
            {
                Assert.Equal(OfficerPID, (string)image["pID"]);
                Assert.Equal(Convert.ToBase64String(photo), (string)image["image"]);
            }
            // The document number alone, with no data parameter, still yields the officer's PID;
            // the PID alone, with no document number, yields an error message spelled as the
            // service sends it.
            Assert.Equal(OfficerPID, (string)selbeNex.GetJson("/linkagepersonimage?IDRequestDocumentNumber=100420230000456&tkey=")["pID"]);
            JObject noDocument = selbeNex.GetJson("/linkagepersonimage?data=" + OfficerPID + "&tkey=");
            Assert.Equal("No targer ID request document number !!!", (string)noDocument["message"]);
        }

        [Fact]
        public void PersonImageByPIDOnBothPaths()
        {
            byte[] photo = File.ReadAllBytes(Path.Combine(SelbeNexHost.Root, "stubs", "data", TargetPID + ".jpg"));
            foreach (JObject image in BothPaths("/linkagepersonimagebypid", "TargetPID=" + TargetPID))
                Assert.Equal(Convert.ToBase64String(photo), (string)image["image"]);
        }

        [Fact]
        public void AnUnknownTargetGivesTheStandInsCodeAndMessage()
        {
            // A PID absent from the interchange data gives code "1", with the interchange's own
            // number and text in message.
            JObject person = selbeNex.GetJson("/linkagepersoninformation?data=9999999999999&tkey=");
            Assert.Equal("1", (string)person["code"]);
            Assert.Equal("1; DATA NOT FOUND", (string)person["message"]);
        }

        [Fact]
        public void ATkeyNotIssuedIsRefused()
        {
            // A key the interchange never issued is refused even though valid officer IDs are
            // sent.
            JObject house = selbeNex.GetJson("/linkagehouseinformation?data=" + TargetPID + "&tkey=NOTISSUED&officerpid=" + OfficerPID + "&officercid=" + OfficerCID);
            Assert.Equal("1", (string)house["code"]);
            Assert.Equal("2; AUTHENTICATION KEY NOT ISSUED", (string)house["message"]);
        }

        [Fact]
        public void APasswordWithURLCharactersStaysOneSegment()
        {
            // Calls the lookup class directly instead of going through HTTP; a password holding
            // '/', '?', '#' and '%' must not keep the lookup from returning code "0".
            var house = new clsHouseInformationLinkageCenter { UserName = "user", Password = "pa/ss?#%", targetPID = TargetPID, TKEY = "" };
            Assert.Equal("0", house.linkageGetHouseInformation().code);
        }

        [Fact]
        public void ATkeyWithoutTheOfficerIDsFailsInTheLookup()
        {
            // Routes that need parameters beyond data already carry a "?", so the request below
            // joins data with "&" for them.
            foreach (string route in new[] { "/linkagehouseinformation", "/linkagepersoninhouse", "/linkagedocumentrequestforpid",
                "/linkagepersonimagebypid?TargetPID=" + TargetPID, "/linkagepersonimage?IDRequestDocumentNumber=100420230000456",
                "/linkagepersoninformationbyname?firstname=A&lastname=B" })
            {
                // A non-empty tkey is sent without officerpid or officercid, and every listed
                // route must answer code "1".
                JObject result = selbeNex.GetJson(route + (route.Contains("?") ? "&" : "?") + "data=" + TargetPID + "&tkey=KEY");
                Assert.Equal("1", (string)result["code"]);
            }
        }

        [Fact]
        public void AMissingTkeyGivesTheRoutesCode()
        {
            // With the tkey parameter left out entirely, rather than sent empty, the route answers
            // with its own code "P001".
            Assert.Equal("P001", (string)selbeNex.GetJson("/linkagepersoninformation?data=" + TargetPID)["code"]);
        }

        [Fact]
        public void AWrongPinStopsTheCardPath()
        {
            // Restored to "1234" rather than cleared, because that is the PIN the fixture sets for
            // the other tests.
            Environment.SetEnvironmentVariable("SCAPI_PIN_ENTRY", "9999");
            try
            {
                JObject image = selbeNex.GetJson("/linkagepersonimagebypid?TargetPID=" + TargetPID + "&tkey=");
                Assert.Equal("1", (string)image["code"]);
                Assert.Equal("Verify PIN Error, message = Verify_PIN : SCAPI error : PIN INCORRECT", (string)image["message"]);
            }
            finally { Environment.SetEnvironmentVariable("SCAPI_PIN_ENTRY", "1234"); }
        }
    }
}
