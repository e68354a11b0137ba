// Stand-in for the maker's cloud service: the home-cloud part of its store, kept as homecloud.json
// under the data folder. A home server is registered under an account as an area (its guid is the
// server's device id at the AAE; name, access code, members with the owner first, expiry). Every
// device that signs in at the AAE has a profile (status, address, NAT details, description), its
// tickets and the time it was last heard from.
sealed class Area
{
    public string Id { get; set; } = "";
    public string Guid { get; set; } = "";
    public string Name { get; set; } = "";
    public string Owner { get; set; } = "";
    public string AccessCode { get; set; } = "";
    public string Host { get; set; } = "";          // the devicemanagerhost it was registered with
    public string Provision { get; set; } = "";     // as the client sent it (encrypted)
    public List<string> Members { get; set; } = new();
    public long Expires { get; set; }               // unix seconds
    public long Heartbeat { get; set; }

    public bool Has(string user) => Members.Contains(user, StringComparer.OrdinalIgnoreCase);
    public bool Expired => Expires < Store.Now();
}

sealed class Device
{
    public string Id { get; set; } = "";
    public string User { get; set; } = "";
    public string Key { get; set; } = "";           // devicemd5mac of its sign-in
    public string Name { get; set; } = "";
    public string Service { get; set; } = "";
    public string Type { get; set; } = "";
    public string Permission { get; set; } = "";
    public string Status { get; set; } = "0";       // as updateprofile last set it
    public string Nat { get; set; } = "";
    public string Desc { get; set; } = "";
    public string Ip { get; set; } = "";
    public string IceInfo { get; set; } = "";
    public List<string> Paired { get; set; } = new();
    public string UserTicket { get; set; } = "";
    public string Ticket { get; set; } = "";
    public long Seen { get; set; }                  // unix seconds of its last sign-in, update or keepalive
    public List<long> Wakes { get; set; } = new();  // wake-up requests sent to it

    // The keepalive names the device by the MD5 of its id.
    public bool Is(string id) => id.Equals(Id, StringComparison.OrdinalIgnoreCase) || id.Equals(Store.Md5Hex(Id), StringComparison.OrdinalIgnoreCase);
}

sealed class HomeCloud
{
    public int NextArea { get; set; }
    public Dictionary<string, string> Cusids { get; set; } = new();
    public List<Area> Areas { get; set; } = new();
    public List<Device> Devices { get; set; } = new();

    public string Cusid(string user) => Cusids.TryGetValue(user, out var c) ? c : Cusids[user] = (10001 + Cusids.Count).ToString();

    // An account sees its own devices and the home servers of the areas it belongs to.
    public IEnumerable<Device> Visible(string user)
    {
        var hosts = Areas.Where(a => a.Has(user)).Select(a => a.Guid).ToList();
        return Devices.Where(d => d.User == user || hosts.Contains(d.Id));
    }
}
