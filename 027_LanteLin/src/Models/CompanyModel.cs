/*
 * Holds one company's record as plain settable properties with no logic; value-type members start
 * at false, zero or Guid.Empty until assigned.
 */
using System;

namespace LanteLin.Models
{

    public class CompanyModel
    {
        public string Uom { get; set; }
        public bool Paid { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// Nullable, so it can stay null when no sync time is set, unlike the other value-type
        /// members.
        /// </summary>
        public DateTime? SyncedAt { get; set; }
        public string LastSyncError { get; set; }
        public bool Active { get; set; }
        public int SourceType { get; set; }
        public bool JdHasConnectionsLink { get; set; }
        public Guid CompanyId { get; set; }
        public string Name { get; set; }
    }
}
