/*
 * Wraps one trading-partner record returned by the service and reuses the owning user's proxy.
 * TypeId reports a record whose type id is 0 as a User, and Id uses that type to choose among the
 * user, location and company ids. A location name may end in "::" followed by a number.
 * LocationName strips that suffix. LocationId parses it when the record carries no location id.
 */
using System;
using System.Globalization;
using Aras.Net;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
    public class TruCoreTradingPartner: TruCoreBase
    {
        private readonly SenderFavouriteList _partner;

        internal TruCoreTradingPartner(TruCoreUser user, SenderFavouriteList partner)
            : base(user.TruCoreService)
        {
            _partner = partner;
        }

        internal int TypeId
        {
            get
            {
                // A record with type id 0 counts as a User, so Id then returns its UserId.
                return IsPotentialPartner() ? (int) RecipientType.User :
                       _partner.RecipientTypeID;
            }
        }

        protected String TypeName
        {
            get
            {
                // Only User and Location have names here. Company, which Id accepts, falls to the
                // exception like any other value.
                switch (TypeId)
                {
                    case (int)RecipientType.User:
                        return RecipientType.User.ToString();
                    case (int)RecipientType.Location:
                        return RecipientType.Location.ToString();
                    default:
                        throw new NotSupportedException(String.Format(CultureInfo.InvariantCulture,
                            "Not supported recipient type - '{0}'", TypeId));
                }
            }
        }

        public Int32 Id
        {
            get
            {
                switch (TypeId)
                {
                    case (int)RecipientType.User:
                        return _partner.UserId;
                    case (int)RecipientType.Location:
                        return LocationId;
                    case (int)RecipientType.Company:
                        return _partner.CompanyID;
                    default:
                        throw new NotSupportedException(String.Format(CultureInfo.InvariantCulture,
                            "Not supported recipient type - '{0}'", TypeId));
                }
            }
    }

        public string LocationName
        {
            get
            {
                var locName = _partner.LocationName;
                // LastIndexOf keeps any earlier "::" in the name: "North::Plant::42" becomes
                // "North::Plant". A null LocationName throws a NullReferenceException here.
                if (locName.Contains("::"))
                {
                    //to support special case, when trading partner name contains "::" inside
                    var ind = locName.LastIndexOf("::", StringComparison.Ordinal);
                    return locName.Substring(0, ind);
                }
                return locName;
            }
        }

        //to support special case, when trading partner name contains "::" inside
        protected int LocationId
        {
            get
            {
                var locId = _partner.LocationID;
                // The name suffix is parsed only when the record's own location id is 0.
                // "North::Plant::42" yields 42. "North::Plant::" or a non-numeric suffix leaves 0.
                if (locId == 0)
                {
                    var locName = _partner.LocationName;
                    if (locName.Contains("::"))
                    {
                        var ind = locName.LastIndexOf("::", StringComparison.Ordinal);
                        var locNum = locName.Substring(ind + "::".Length);
                        int parsedLocId;
                        if (!String.IsNullOrEmpty(locNum) && int.TryParse(locNum, out parsedLocId))
                        {
                            locId = parsedLocId;
                        }
                    }

                }
                return locId;
            }
        }

        public String UserName{ get { return _partner.UserName; } }

        public String UserFirstName { get { return _partner.FirstName; } }

        public String UserLastName { get { return _partner.LastName; } }

        public String Email { get { return _partner.Email; } }

        public String Company { get { return _partner.CompanyName; } }

        private bool IsPotentialPartner() { return _partner.RecipientTypeID == 0; }

    }
}
