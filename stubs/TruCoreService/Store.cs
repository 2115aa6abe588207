// Stand-in for the outside TruCore exchange web service: the state it keeps. Companies, locations,
// users, networks and FTP accounts come from the data file named by the TruCoreData setting; the
// transactions the service is asked to create live in memory for the life of the application.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.Linq;
using System.Web.Hosting;
using System.Xml.Linq;

namespace TruCoreStub
{
    internal class Location
    {
        internal int Id, CompanyId, ServiceUserId;
        internal string Name, CompanyName, License, City, Zip, Address;
        internal string FtpHost, FtpUser, FtpPassword, FtpUpload, FtpDownload;
        internal List<int> Networks = new List<int>();
    }

    internal class User
    {
        internal int Id, LocationId;
        internal string Name, First, Last, Title, Email, Status, PublicKey;
    }

    internal class Network
    {
        internal int Id;
        internal string Name, PublicKey, PrivateKey;
    }

    internal class Recipient
    {
        internal int Type, Id;
    }

    internal class Transaction
    {
        internal string Id, Number, Notes;
        internal int SenderId, NetworkId, KeepDays;
        internal DateTime Created, Activity;
        internal List<Recipient> Recipients = new List<Recipient>();
        internal List<string> Files = new List<string>();
        // Recipient user id -> last status the recipient reported (DELIVERED, RECEIVED).
        internal Dictionary<int, string> Statuses = new Dictionary<int, string>();
    }

    internal static class Store
    {
        // The recipient type digit that leads each recipient id (user, location, company).
        internal const int UserType = 1, LocationType = 2, CompanyType = 3;

        internal static readonly object Lock = new object();
        internal static readonly List<Location> Locations = new List<Location>();
        internal static readonly List<User> Users = new List<User>();
        internal static readonly List<Network> Networks = new List<Network>();
        internal static readonly List<Transaction> Transactions = new List<Transaction>();
        private static int _lastNumber;

        static Store()
        {
            XDocument data = XDocument.Load(HostingEnvironment.MapPath(ConfigurationManager.AppSettings["TruCoreData"]));
            foreach (XElement n in data.Root.Elements("Network"))
            {
                Networks.Add(new Network { Id = (int)n.Attribute("id"), Name = (string)n.Attribute("name"),
                    PublicKey = (string)n.Attribute("publicKey"), PrivateKey = (string)n.Attribute("privateKey") });
            }
            foreach (XElement c in data.Root.Elements("Company"))
            {
                foreach (XElement l in c.Elements("Location"))
                {
                    XElement ftp = l.Element("Ftp");
                    var location = new Location
                    {
                        Id = (int)l.Attribute("id"), Name = (string)l.Attribute("name"), License = (string)l.Attribute("license"),
                        CompanyId = (int)c.Attribute("id"), CompanyName = (string)c.Attribute("name"),
                        City = (string)l.Attribute("city"), Zip = (string)l.Attribute("zip"), Address = (string)l.Attribute("address"),
                        ServiceUserId = (int)l.Attribute("serviceUser"),
                        FtpHost = (string)ftp.Attribute("host"), FtpUser = (string)ftp.Attribute("user"), FtpPassword = (string)ftp.Attribute("password"),
                        FtpUpload = (string)ftp.Attribute("upload"), FtpDownload = (string)ftp.Attribute("download")
                    };
                    location.Networks.AddRange(l.Elements("Network").Select(n => (int)n.Attribute("id")));
                    Locations.Add(location);
                    foreach (XElement u in l.Elements("User"))
                    {
                        Users.Add(new User
                        {
                            Id = (int)u.Attribute("id"), LocationId = location.Id, Name = (string)u.Attribute("name"),
                            First = (string)u.Attribute("first"), Last = (string)u.Attribute("last"), Title = (string)u.Attribute("title"),
                            Email = (string)u.Attribute("email"), Status = (string)u.Attribute("status"), PublicKey = (string)u.Attribute("publicKey")
                        });
                    }
                }
            }
        }

        internal static string NextNumber()
        {
            _lastNumber++;
            return "TRN" + _lastNumber.ToString("D6", CultureInfo.InvariantCulture);
        }

        internal static User FindUser(int id)
        {
            return Users.FirstOrDefault(u => u.Id == id);
        }

        internal static Location FindLocation(int id)
        {
            return Locations.FirstOrDefault(l => l.Id == id);
        }

        internal static Transaction FindTransaction(string id)
        {
            return Transactions.FirstOrDefault(t => t.Id == id);
        }

        /// <summary>The users a recipient stands for: the user, or every user of the location or company.</summary>
        internal static IEnumerable<User> UsersOf(Recipient r)
        {
            switch (r.Type)
            {
                case UserType:
                    return Users.Where(u => u.Id == r.Id);
                case LocationType:
                    return Users.Where(u => u.LocationId == r.Id);
                case CompanyType:
                    return Users.Where(u => FindLocation(u.LocationId).CompanyId == r.Id);
                default:
                    return Enumerable.Empty<User>();
            }
        }
    }
}
