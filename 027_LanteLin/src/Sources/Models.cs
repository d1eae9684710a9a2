using System;
using LanteLin.Models;

namespace LanteLin.Sources
{
    /// <summary>
    /// The service's answer to a token exchange or refresh: the same authToken, refreshToken and expiration as
    /// Token, so it can be handed to TokenRefresh again.
    /// </summary>
    public class ExchangeToken : Token
    {
    }

    /// <summary>
    /// Body of POST /api/imports/isoxml: the TASKDATA.XML text for a company of the user.
    /// </summary>
    public class ImportIsoXmlModel
    {
        public Guid CompanyId { get; set; }
        public string PartnerId { get; set; }
        public string Xml { get; set; }
    }

    /// <summary>
    /// Answer of POST /api/imports/isoxml: ErrorReason None when the import was taken.
    /// </summary>
    public class IsoXmlImportResult
    {
        public bool Success { get; set; }
        public IsoXmlImportResultErrorReason ErrorReason { get; set; }
        public string ErrorMessage { get; set; }
    }
}
