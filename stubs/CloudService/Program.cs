// Stand-in for the maker's cloud service that the sync program and the home-cloud library talk
// to: the portal, the service gateway, the info relay, the web relay, the AAE (device sign-in and
// profiles), the home server's gateway reached through the tunnel, the health report, the log
// upload and the update feed, all on the same HTTPS ports (and any plain HTTP ones) on 127.0.0.1.
// It signs in the accounts it is started with and those newregister creates, keeps their folders
// and files, areas and devices under the data folder (Store.cs, HomeCloud.cs) and answers in the
// XML forms the clients parse. Request bodies that are not XML arrive encrypted with the products'
// SimpleEncrypt (newregister: with the AES of newregister2); the reply is encrypted the same way.
//
//   dotnet CloudService.dll --data DIR [--port N]... [--http-port N]... --account ID:PASSWORD[:ACCESSCODE]...
//     [--pem FILE] [--must-reset ID]... [--capacity MB] [--maxfilesize MB] [--maxbackuppc N]
//     [--package NAME] [--syncinterval SECONDS] [--whitelist EXTS | --blacklist EXTS]
//     [--relay|--stun|--turn HOST:PORT]... [--area-days N] [--device-timeout SECONDS]
//     [--update-version VERSION --update-link URL]
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Xml;
using Microsoft.AspNetCore.Server.Kestrel.Core;

string data = "", pem = "", package = "Standard", whitelist = "", blacklist = "", updateVersion = "", updateLink = "", servers = "";
long capacity = 10240, maxFileSize = 1024, maxBackupPc = 3, syncInterval = 30, areaDays = 365, deviceTimeout = 90;
var ports = new List<int>();
var httpPorts = new List<int>();
var accounts = new List<Account>();
var mustReset = new List<string>();
try
{
    for (int i = 0; i < args.Length; i++)
    {
        string v = i + 1 < args.Length ? args[i + 1] : throw new ArgumentException(args[i] + " needs a value");
        switch (args[i++])
        {
            case "--data": data = Path.GetFullPath(v); break;
            case "--port": ports.Add(int.Parse(v)); break;
            case "--http-port": httpPorts.Add(int.Parse(v)); break;
            case "--pem": pem = Path.GetFullPath(v); break;
            case "--account":
                var p = v.Split(':');
                accounts.Add(new Account(p[0], p.Length > 1 ? p[1] : throw new ArgumentException("--account ID:PASSWORD"), p.Length > 2 ? p[2] : "", false));
                break;
            case "--must-reset": mustReset.Add(v); break;
            case "--capacity": capacity = long.Parse(v); break;
            case "--maxfilesize": maxFileSize = long.Parse(v); break;
            case "--maxbackuppc": maxBackupPc = long.Parse(v); break;
            case "--package": package = v; break;
            case "--syncinterval": syncInterval = long.Parse(v); break;
            case "--whitelist": whitelist = v; break;
            case "--blacklist": blacklist = v; break;
            case "--relay" or "--stun" or "--turn": servers += $"<{args[i - 1][2..]}info>{SecurityElement.Escape(v)}</{args[i - 1][2..]}info>"; break;
            case "--area-days": areaDays = long.Parse(v); break;
            case "--device-timeout": deviceTimeout = long.Parse(v); break;
            case "--update-version": updateVersion = Version.Parse(v).ToString(); break;
            case "--update-link": updateLink = v; break;
            default: throw new ArgumentException("unknown option " + args[i - 1]);
        }
    }
    if (data == "") throw new ArgumentException("--data is required");
    if ((updateVersion == "") != (updateLink == "")) throw new ArgumentException("--update-version and --update-link go together");
}
catch (Exception e)
{
    Console.Error.WriteLine("CloudService: " + e.Message);
    Console.Error.WriteLine("usage: CloudService --data DIR [--port N]... --account ID:PASSWORD[:ACCESSCODE]... [--pem FILE] [--must-reset ID]... [--capacity MB] [--maxfilesize MB] [--maxbackuppc N] [--package NAME] [--syncinterval S] [--whitelist EXTS | --blacklist EXTS] [--http-port N]... [--relay|--stun|--turn HOST:PORT]... [--area-days N] [--device-timeout S] [--update-version V --update-link URL]");
    return 2;
}
if (ports.Count == 0) ports.Add(8443);
Directory.CreateDirectory(data);
accounts = accounts.Select(a => a with { MustReset = mustReset.Contains(a.Id, StringComparer.OrdinalIgnoreCase) }).ToList();

var cert = Certificate(data);
if (pem == "") pem = Path.Combine(data, "cert.pem");
else { Directory.CreateDirectory(Path.GetDirectoryName(pem)!); File.WriteAllText(pem, cert.ExportCertificatePem()); }

var store = new Store(data, accounts);
var cipher = new Obsaza.Utility.SimpleEncrypt();
const long MB = 1048576, TicketLife = 86400;
var home = store.Home;

var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.Services.Configure<HostOptions>(o => o.ShutdownTimeout = TimeSpan.FromSeconds(2));
builder.WebHost.ConfigureKestrel(k =>
{
    k.Limits.MaxRequestBodySize = null;
    foreach (int port in ports)
        k.Listen(IPAddress.Loopback, port, l => { l.Protocols = HttpProtocols.Http1; l.UseHttps(cert); });
    foreach (int port in httpPorts)
        k.Listen(IPAddress.Loopback, port, l => l.Protocols = HttpProtocols.Http1);
});
var app = builder.Build();

// ---- portal and service gateway (plain XML from AAA; getinfo comes through the info-relay wrapper) ----

// The sync program sends hashpwd and takes the gateway with its scheme; the home-cloud library
// sends password and puts "https://" in front itself.
Api("/member/requestservicegateway/", c =>
{
    if (store.Check(c.V("userid"), c.Pw) == null) throw new Fail(2);
    return $"<requestservicegateway><status>0</status><servicegateway>{(c.X["hashpwd"] != null ? "https://" : "")}{c.Host}</servicegateway></requestservicegateway>";
});

Api("/member/requesttoken/", c =>
{
    var a = store.Check(c.V("userid"), c.Pw) ?? throw new Fail(2);
    if (a.MustReset) throw new Fail(20);
    return $"<aaa><status>0</status><token>{store.Token(a, c.V("token"))}</token><inforelay>{c.Host}</inforelay><webrelay>{c.Host}</webrelay>"
        + $"<filerelay>{c.Host}</filerelay>{Package()}</aaa>";
});

// Home cloud: the home server's gateway, reached directly (sync program) or through the tunnel
// under /sg (home-cloud library). The access code is the account's or that of an area the account
// belongs to. The sync program adds its own SSL port to each relay host.
foreach (string sg in new[] { "", "/sg" })
{
    Api(sg + "/member/obtaintoken/", c =>
    {
        var a = store.Find(c.V("userid"));
        string code = c.V("accesscode");
        if (a == null || code == "" || a.AccessCode != code && !home.Areas.Any(x => x.AccessCode == code && x.Has(a.Id))) throw new Fail(2);
        string h = c.Ctx.Request.Host.Host;
        return $"<obtaintoken><status>0</status><token>{store.Token(a, "")}</token><inforelay>{h}</inforelay><webrelay>{h}</webrelay><filerelay>{h}</filerelay>{Package()}</obtaintoken>";
    });

    // The members of the area with the access code, the owner first, and the bytes each keeps.
    Api(sg + "/member/listattachablemember/", c =>
    {
        var area = home.Areas.FirstOrDefault(x => x.AccessCode != "" && x.AccessCode == c.V("accesscode") && x.Has(c.V("userid"))) ?? throw new Fail(2);
        return $"<listattachablemember><status>0</status><isexpired>{(area.Expired ? 1 : 0)}</isexpired>"
            + string.Concat(area.Members.Select(m => $"<member><userid>{E(m)}</userid><usedspace>{store.TreeOf(m).UsedBytes}</usedspace></member>")) + "</listattachablemember>";
    });
}

Api("/member/getinfo/", c =>
{
    var (a, t) = Need(c);
    string feature = whitelist != "" ? $"<feature name=\"UploadableFileExtension\" enable=\"1\"><property name=\"WhiteList\" value=\"{E(whitelist)}\" /></feature>"
        : blacklist != "" ? $"<feature name=\"UploadableFileExtension\" enable=\"1\"><property name=\"BlackList\" value=\"{E(blacklist)}\" /></feature>" : "";
    return $"<getinfo><status>0</status><usedcapacity>{(t.UsedBytes + MB - 1) / MB}</usedcapacity><package><display>{E(package)}</display>"
        + $"<capacity>{capacity}</capacity><featurelist>{feature}</featurelist></package></getinfo>";
});

Api("/member/applyrefereebonus/", c =>
{
    var a = store.Find(c.V("userid")) ?? throw new Fail(2);
    var t = store.TreeOf(a.Id);
    if (t.BonusApplied) throw new Fail(501);
    t.BonusApplied = true;
    store.Save(a.Id);
    return "<applyrefereebonus><status>0</status></applyrefereebonus>";
});

// ---- home cloud: portal ----

Api("/member/listattachablearea/", c =>
{
    var a = Portal(c);
    var areas = home.Areas.Where(x => x.Has(a.Id)).ToList();
    return "<listattachablearea><status>0</status>" + string.Concat(areas.Select(x => $"<attachablearea><attachableareaid>{x.Id}</attachableareaid>"
        + $"<attachableareaname>{E(x.Name)}</attachableareaname><areaguid>{E(x.Guid)}</areaguid><accesscode>{x.AccessCode}</accesscode>"
        + $"<devicemanagerhost>{E(x.Host)}</devicemanagerhost><owner>{E(x.Owner)}</owner></attachablearea>"))
        + $"<expiredtime>{(areas.Count > 0 ? Time(areas[^1].Expires) : "")}</expiredtime></listattachablearea>";
});

// Registers the home server (areaguid: its device id at the AAE) as a new area of the account.
Api("/member/initattachablearea/", c =>
{
    var a = Portal(c);
    string guid = c.V("areaguid");
    if (guid == "") throw new Fail(255);
    if (home.Areas.Any(x => x.Guid.Equals(guid, StringComparison.OrdinalIgnoreCase))) throw new Fail(501);
    var area = new Area { Id = (++home.NextArea).ToString(), Guid = guid, Name = c.V("attachableareaname"), Owner = a.Id, AccessCode = Store.NewId(4),
        Host = c.V("devicemanagerhost"), Provision = c.V("provision"), Members = [a.Id], Expires = Store.Now() + areaDays * 86400 };
    home.Areas.Add(area);
    store.SaveHome();
    return $"<initattachablearea><status>0</status><attachableareaid>{area.Id}</attachableareaid></initattachablearea>";
});

// Resets the area's credential: a new access code.
Api("/member/resetattachablearea/", c =>
{
    var area = Owned(c, Portal(c));
    area.AccessCode = Store.NewId(4);
    store.SaveHome();
    return $"<resetattachablearea><status>0</status><accesscode>{area.AccessCode}</accesscode></resetattachablearea>";
});

Api("/member/deleteattachableareamember/", c =>
{
    var area = Owned(c, Portal(c));
    string m = c.V("memberuserid");
    if (m.Equals(area.Owner, StringComparison.OrdinalIgnoreCase) || area.Members.RemoveAll(x => x.Equals(m, StringComparison.OrdinalIgnoreCase)) == 0) throw new Fail(255);
    store.SaveHome();
    return "<deleteattachableareamember><status>0</status></deleteattachableareamember>";
});

Api("/member/invitetoattachablearea/", c =>
{
    var area = Owned(c, Portal(c));
    if (c.V("inviteeuserid") == "") throw new Fail(255);
    var b = store.Find(c.V("inviteeuserid")) ?? throw new Fail(249);
    if (area.Has(b.Id)) throw new Fail(501);
    area.Members.Add(b.Id);
    store.SaveHome();
    return "<invitetoattachablearea><status>0</status></invitetoattachablearea>";
});

Api("/member/queryexistence/", c =>
{
    if (c.V("userid") == "") throw new Fail(255);
    return store.Find(c.V("userid")) == null ? "<queryexistence><status>0</status><existence>0</existence></queryexistence>"
        : "<queryexistence><status>0</status><existence>1</existence><asusssostate>1</asusssostate></queryexistence>";
});

// The area's heartbeat from a member: 1 while the area is in force, 0 once it has expired.
Api("/member/attachableareaheartbeat/", c =>
{
    var a = Portal(c);
    var area = home.Areas.FirstOrDefault(x => x.Guid.Equals(c.V("areaguid"), StringComparison.OrdinalIgnoreCase) && x.Has(a.Id)) ?? throw new Fail(260);
    area.Heartbeat = Store.Now();
    store.SaveHome();
    return $"<attachableareaheartbeat><status>0</status><attachableareastate>{(area.Expired ? 0 : 1)}</attachableareastate></attachableareaheartbeat>";
});

// What the account holds: its storage package and the home-cloud service of each area it owns.
Api("/member/listmerchandise/", c =>
{
    var a = store.OfToken(c.V("token"));
    if (a == null || !a.Id.Equals(c.V("userid"), StringComparison.OrdinalIgnoreCase)) throw new Fail(2);
    return $"<listmerchandise><status>0</status><merchandise><type>Storage</type><display>{E(package)}</display><capacity>{capacity}</capacity></merchandise>"
        + string.Concat(home.Areas.Where(x => x.Owner == a.Id).Select(x => $"<merchandise><type>HomeCloud</type><attachableareaid>{x.Id}</attachableareaid><endtime>{Time(x.Expires)}</endtime></merchandise>"))
        + "</listmerchandise>";
});

// A new account; hashpwd is the lower-case MD5 hex of its password. newregister2 sends the same
// XML with the AES of newregister2 (plain HTTP portal).
Api("/member/newregister/", c =>
{
    string id = c.V("userid"), hash = c.V("hashpwd").ToLowerInvariant();
    if (id == "" || !Regex.IsMatch(hash, "^[0-9a-f]{32}$")) throw new Fail(255);
    if (store.Find(id) != null) throw new Fail(501);
    store.Register(new Account(id, "", "", false, hash, c.V("email")));
    return "<newregister><status>0</status></newregister>";
}, aes: true);

// ---- home cloud: AAE (device sign-in and profiles); passwd is the plain password here ----

Api("/aae/getservicearea", c =>
{
    if (store.Check(c.V("userid"), Store.Md5Hex(c.V("passwd"))) == null) throw new Fail(1);
    return $"<getservicearea><status>0</status><servicearea>{c.Host}</servicearea></getservicearea>";
});

// One device per account and devicemd5mac; its tickets stay while it keeps in touch.
Api("/aae/login", c =>
{
    var a = store.Check(c.V("userid"), Store.Md5Hex(c.V("passwd"))) ?? throw new Fail(1);
    if (c.V("devicemd5mac") == "") throw new Fail(7);
    var d = home.Devices.FirstOrDefault(x => x.User == a.Id && x.Key == c.V("devicemd5mac"));
    if (d == null) home.Devices.Add(d = new Device { Id = Store.NewId(16), User = a.Id, Key = c.V("devicemd5mac") });
    if (d.Ticket == "" || d.Seen + TicketLife < Store.Now()) (d.Ticket, d.UserTicket) = (Store.NewId(16), Store.NewId(16));
    (d.Name, d.Service, d.Type, d.Permission) = (c.V("devicename"), c.V("deviceservice"), c.V("devicetype"), c.V("permission"));
    Seen(d, c);
    return $"<login><status>0</status><cusid>{home.Cusid(a.Id)}</cusid><userticket>{d.UserTicket}</userticket><deviceticket>{d.Ticket}</deviceticket>"
        + $"<deviceid>{d.Id}</deviceid><deviceticketexpiretime>{Time(d.Seen + TicketLife)}</deviceticketexpiretime>{servers}</login>";
});

Api("/aae/listprofile", c =>
{
    var d = Ticket(c, false);
    return "<listprofile><status>0</status>" + string.Concat(home.Visible(d.User).Select(x => $"<profile><deviceid>{x.Id}</deviceid><devicename>{E(x.Name)}</devicename>"
        + $"<deviceip>{x.Ip}</deviceip><devicestatus>{State(x)}</devicestatus><devicenat>{E(x.Nat)}</devicenat><devicedesc>{E(x.Desc)}</devicedesc></profile>")) + "</listprofile>";
});

Api("/aae/updateprofile", c =>
{
    var d = Ticket(c);
    var p = c.X["profile"] ?? throw new Fail(7);
    string V(string n) => p[n]?.InnerText.Trim() ?? "";
    (d.Name, d.Service, d.Status, d.Permission, d.Nat, d.Desc) = (V("devicename"), V("deviceservice"), V("devicestatus"), V("permission"), V("devicenat"), V("devicedesc"));
    Seen(d, c);
    return "<updateprofile><status>0</status></updateprofile>";
});

Api("/aae/keepalive", c =>
{
    Seen(Ticket(c), c);
    return "<keepalive><status>0</status></keepalive>";
});

Api("/aae/updateiceinfo", c =>
{
    var d = Ticket(c);
    d.IceInfo = c.V("iceinfo");
    Seen(d, c);
    return "<updateiceinfo><status>0</status></updateiceinfo>";
});

Api("/aae/userbindtodevice_update", c =>
{
    var d = Ticket(c);
    d.Paired = c.X.SelectNodes("paireduser_userid")!.Cast<XmlNode>().Select(n => n.InnerText.Trim()).ToList();
    Seen(d, c);
    return "<userbindtodevice_update><status>0</status></userbindtodevice_update>";
});

// A sleeping device (4) gets the wake-up request, kept with it; an online one needs none; an
// offline one without a wake-capable adapter can't be woken.
Api("/aae/wakeupdevice", c =>
{
    var d = Ticket(c);
    var t = home.Visible(d.User).FirstOrDefault(x => x.Id.Equals(c.V("todeviceid"), StringComparison.OrdinalIgnoreCase)) ?? throw new Fail(3, "no such device");
    string s = State(t);
    if (s == "0") throw new Fail(6, "the device is offline and can't be woken");
    if (s == "4") { t.Wakes.Add(Store.Now()); store.SaveHome(); }
    return "<wakeupdevice><status>0</status></wakeupdevice>";
});

// ---- health report, log upload, update feed ----

// Each report is kept as sent, one line each, in the order they arrive; the answer is a "status"
// header.
foreach (string path in new[] { "/gatherClientHealthState", "/omniutils/gatherClientHealthState" })
    app.MapPost(path, async (HttpContext ctx) =>
    {
        string body = (await new StreamReader(ctx.Request.Body, Encoding.UTF8).ReadToEndAsync()).Trim();
        if (body != "") lock (store.Gate) File.AppendAllText(Path.Combine(data, "health.jsonl"), body.ReplaceLineEndings(" ") + "\n");
        ctx.Response.Headers["status"] = body != "" ? "200" : "400";
        Log(ctx, body != "" ? "200" : "400");
        return Results.Text("");
    });

// The log-upload library's zip, kept as logs/<serviceid>/<file name>.
app.MapPost("/logupload/{service}/{name}", async (HttpContext ctx, string service, string name) =>
{
    var body = new MemoryStream();
    await ctx.Request.Body.CopyToAsync(body);
    bool ok = !new[] { service, name }.Any(x => x is "." or ".." || x.IndexOfAny(['/', '\\']) >= 0) && name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase);
    try { using var zip = new System.IO.Compression.ZipArchive(body, System.IO.Compression.ZipArchiveMode.Read, true); _ = zip.Entries.Count; }
    catch (InvalidDataException) { ok = false; }
    Log(ctx, ok ? "200" : "400");
    if (!ok) return Results.StatusCode(400);
    string file = Path.Combine(data, "logs", service, name);
    Directory.CreateDirectory(Path.GetDirectoryName(file)!);
    await File.WriteAllBytesAsync(file, body.ToArray());
    return Results.Text($"logs/{service}/{name}");
});

// The update feed: an item with the version and link given at start when it is newer than the
// version the caller sends (v=%1.0.0.0%, the % signs sent raw or escaped).
app.MapMethods("/gus/homecloudserver/server/", ["GET", "POST"], (HttpContext ctx) =>
{
    var m = Regex.Match(ctx.Request.QueryString.Value ?? "", @"[?&]v=(?:%25|%)?([0-9.]+)");
    bool newer = updateVersion != "" && (!Version.TryParse(m.Groups[1].Value, out var have) || Version.Parse(updateVersion) > have);
    Log(ctx, newer ? updateVersion : "none");
    return Results.Text("<?xml version=\"1.0\" encoding=\"utf-8\"?><rss version=\"2.0\"><channel><title>update</title>" + (newer ? $"<item><title>{updateVersion}</title>"
        + $"<link>{E(updateLink)}</link><guid>{updateVersion}</guid><description>Version {updateVersion} is available.</description></item>" : "") + "</channel></rss>", "text/xml; charset=utf-8", Encoding.UTF8);
});

// ---- info relay ----

Api("/folder/getmysyncfolder/", c =>
{
    var (a, t) = Need(c);
    return $"<getmysyncfolder><status>0</status><id>{t.SyncFolder}</id></getmysyncfolder>";
});

Api("/folder/getallchangeseq/", c =>
{
    var (a, t) = Need(c);
    var sb = new StringBuilder($"<getallchangeseq><status>0</status><scrip>{t.Seq}</scrip><syncinterval>{syncInterval}</syncinterval>");
    foreach (long id in t.Tracked.Prepend(t.SyncFolder).Distinct().Where(id => t.Folder(id) != null))
        sb.Append($"<syncfolder><folderid>{id}</folderid><changeseq>{t.Folder(id)!.Seq}</changeseq></syncfolder>");
    return sb.Append("</getallchangeseq>").ToString();
});

Api("/folder/getchangeseq/", c =>
{
    var (a, t) = Need(c);
    var f = t.Folder(c.L("folderid")) ?? throw new Fail(218);
    return $"<getchangeseq><status>0</status><scrip>{t.Seq}</scrip><changeseq>{f.Seq}</changeseq></getchangeseq>";
});

Api("/folder/setchangeseq/", c =>
{
    var (a, t) = Need(c);
    var f = t.Folder(c.L("folderid")) ?? throw new Fail(218);
    if (!t.Tracked.Contains(f.Id)) { t.Tracked.Add(f.Id); store.Save(a.Id); }
    return $"<setchangeseq><status>0</status><scrip>{t.Seq}</scrip></setchangeseq>";
});

Api("/folder/browse/", Browse);
Api("/inforelay/browsefolder/", Browse);

Api("/find/propfind/", c =>
{
    var (a, t) = Need(c);
    var p = t.Folder(c.L("parent")) ?? throw new Fail(218);
    var n = t.Child(p.Id, c.V("find"), c.V("type") switch { "system.folder" => true, "system.file" => false, _ => null });
    return n == null ? $"<propfind><status>0</status><scrip>{t.Seq}</scrip><type>system.notfound</type></propfind>"
        : $"<propfind><status>0</status><scrip>{t.Seq}</scrip><type>{(n.Folder ? "system.folder" : "system.file")}</type><id>{n.Id}</id></propfind>";
});

Api("/folder/create/", c =>
{
    var (a, t) = Need(c);
    var p = t.Folder(c.L("parent")) ?? throw new Fail(218);
    if (t.Child(p.Id, c.V("display"), null) != null) throw new Fail(214);
    var n = t.Add(p.Id, true, c.V("display"), Attribute(c.X["attribute"]?.InnerXml));
    n.ComputerSeq = c.V("computerseq");
    t.Touch(n.Id);
    store.Save(a.Id);
    return $"<create><status>0</status><scrip>{t.Seq}</scrip><id>{n.Id}</id></create>";
});

// The computer's backup folder, under the backup area (-3); one per machine name, up to maxbackuppc.
Api("/folder/initbackup/", c =>
{
    var (a, t) = Need(c);
    var n = t.Child(Tree.BackupRoot, c.V("display"), true);
    if (n == null)
    {
        if (t.Children(Tree.BackupRoot).Count(x => x.Folder) >= maxBackupPc) throw new Fail(241);
        n = t.Add(Tree.BackupRoot, true, c.V("display"), Attribute(c.X["attribute"]?.InnerXml));
        t.Touch(n.Id);
    }
    n.ComputerSeq = c.V("computerseq");
    store.Save(a.Id);
    return $"<create><status>0</status><scrip>{t.Seq}</scrip><id>{n.Id}</id></create>";
});

Api("/fsentry/getentryinfo/", c =>
{
    var (a, t) = Need(c);
    var n = t.Get(c.L("entryid"));
    if (n == null || n.Id < 0 || n.Folder != (c.V("isfolder") == "1")) throw new Fail(218);
    return $"<getentryinfo><status>0</status><scrip>{t.Seq}</scrip><id>{n.Id}</id><display>{n.Display}</display><isfolder>{(n.Folder ? 1 : 0)}</isfolder>"
        + $"<parent>{n.Parent}</parent><headversion>{n.HeadVersion}</headversion><filesize>{n.Size}</filesize><createdtime>{n.Created}</createdtime>"
        + $"<lastmodifiedtime>{n.Modified}</lastmodifiedtime><attribute>{n.Attribute}</attribute></getentryinfo>";
});

Api("/file/updateattribute/", c =>
{
    var (a, t) = Need(c);
    var n = t.Get(c.L("fileid"));
    if (n == null || n.Folder) throw new Fail(218);
    n.Attribute = Attribute(c.X["attribute"]?.InnerXml);
    t.Touch(n.Id);
    store.Save(a.Id);
    return $"<updateattribute><status>0</status><scrip>{t.Seq}</scrip></updateattribute>";
});

// Lost files: entries whose bytes the service no longer has.
Api("/file/getlostfiles/", c =>
{
    var (a, t) = Need(c);
    var lost = t.Nodes.Values.Where(n => !n.Folder && !File.Exists(store.Blob(a.Id, n.Id)));
    return "<getlostfiles><status>0</status>" + string.Concat(lost.Select(n => $"<file><id>{n.Id}</id></file>")) + "</getlostfiles>";
});

// The client cannot send a lost file again: the entry is dropped.
Api("/file/setclientunrecoverablefiles/", c =>
{
    var (a, t) = Need(c);
    var n = t.Get(c.L("fileid"));
    if (n == null || n.Folder) throw new Fail(218);
    if (!File.Exists(store.Blob(a.Id, n.Id)))
    {
        store.Remove(a.Id, t, n.Id);
        t.Touch(n.Parent);
        store.Save(a.Id);
    }
    return "<setclientunrecoverablefiles><status>0</status></setclientunrecoverablefiles>";
});

foreach (var kind in new[] { "folder", "file" })
{
    bool folder = kind == "folder";
    Api($"/{kind}/remove/", c =>
    {
        var (a, t) = Need(c);
        var n = Entry(c, t, folder);
        store.Remove(a.Id, t, n.Id);
        t.Touch(n.Parent);
        store.Save(a.Id);
        return $"<remove><status>0</status><scrip>{t.Seq}</scrip></remove>";
    });
    Api($"/{kind}/move/", c =>
    {
        var (a, t) = Need(c);
        var n = Entry(c, t, folder);
        var p = t.Folder(c.L("parent")) ?? throw new Fail(218);
        if (t.IsUnder(p.Id, n.Id)) throw new Fail(245);
        if (t.Child(p.Id, n.Display, null) is Node same && same != n) throw new Fail(214);
        t.Touch(n.Parent);
        n.Parent = p.Id;
        t.Touch(n.Id);
        store.Save(a.Id);
        return $"<move><status>0</status><scrip>{t.Seq}</scrip></move>";
    });
    Api($"/{kind}/rename/", c =>
    {
        var (a, t) = Need(c);
        var n = Entry(c, t, folder);
        if (t.Child(n.Parent, c.V("display"), null) is Node same && same != n) throw new Fail(214);
        n.Display = c.V("display");
        t.Touch(n.Id);
        store.Save(a.Id);
        return $"<rename><status>0</status><scrip>{t.Seq}</scrip></rename>";
    });
}

// ---- web relay ----

app.MapGet("/webrelay/directdownload/{token}/", async (HttpContext ctx, string token) =>
{
    var a = store.OfToken(token);
    if (a == null) { Log(ctx, "403"); ctx.Response.StatusCode = 403; return; }
    string blob;
    lock (store.Gate)
    {
        var n = store.TreeOf(a.Id).Get(long.TryParse(ctx.Request.Query["fi"], out var fi) ? fi : 0);
        blob = n == null || n.Folder ? "" : store.Blob(a.Id, n.Id);
    }
    if (blob == "" || !File.Exists(blob))
    {
        Log(ctx, "fe");
        ctx.Response.Redirect($"https://{ctx.Request.Host}/?fe=filenotfound");
        return;
    }
    using var fs = new FileStream(blob, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
    long.TryParse(ctx.Request.Query["of"], out long of);
    fs.Position = Math.Clamp(of, 0, fs.Length);
    Log(ctx, "0");
    ctx.Response.ContentType = "application/octet-stream";
    ctx.Response.ContentLength = fs.Length - fs.Position;
    await fs.CopyToAsync(ctx.Response.Body);
});
app.MapGet("/", (HttpContext ctx) => Results.Text("<status>0</status>", "text/xml"));

Web("/webrelay/initbinaryupload/", async (a, q, ctx) =>
{
    long size = long.Parse(q["fs"]!);
    string na = q["na"].ToString(), sg = q["sg"].ToString();
    lock (store.Gate)
    {
        var t = store.TreeOf(a.Id);
        var p = t.Folder(long.TryParse(q["pa"], out var pa) ? pa : 0) ?? throw new Fail(218);
        var old = t.Get(long.TryParse(q["fi"], out var fi) ? fi : 0) is { Folder: false } o ? o : null;
        if (old == null && t.Child(p.Id, na, null) != null) throw new Fail(214);
        if (maxFileSize > 0 && size > maxFileSize * MB) throw new Fail(221);
        if (t.UsedBytes - (old?.Size ?? 0) + size > capacity * MB) throw new Fail(224);
        string tx = q["tx"].ToString();
        var up = LoadUpload(a, tx);
        if (up == null || up.Parent != p.Id || up.Display != na || up.Size != size || up.Sha != sg)
        {
            tx = Convert.ToHexString(RandomNumberGenerator.GetBytes(16)).ToLowerInvariant();
            up = new Upload { Parent = p.Id, Display = na, Attribute = Attribute(q["at"]), Size = size, Sha = sg, FileId = old?.Id ?? 0 };
            File.WriteAllText(store.UploadPath(a.Id, tx) + ".json", JsonSerializer.Serialize(up));
            File.WriteAllBytes(store.UploadPath(a.Id, tx) + ".part", []);
        }
        long offset = new FileInfo(store.UploadPath(a.Id, tx) + ".part").Length;
        return $"<initbinaryupload><status>0</status><transid>{tx}</transid><offset>{offset}</offset>"
            + (old != null ? $"<latestchecksum>{old.Sha}</latestchecksum>" : "") + "</initbinaryupload>";
    }
});

// The body is the file's bytes from the offset init gave; a cut-off body keeps what arrived.
Web("/webrelay/resumebinaryupload/", async (a, q, ctx) =>
{
    string tx = q["tx"].ToString();
    var up = LoadUpload(a, tx) ?? throw new Fail(220);
    long length;
    using (var fs = new FileStream(store.UploadPath(a.Id, tx) + ".part", FileMode.Append))
    {
        try { await ctx.Request.Body.CopyToAsync(fs); }
        catch (Exception e) when (e is IOException or Microsoft.AspNetCore.Http.BadHttpRequestException or OperationCanceledException) { return ""; }
        length = fs.Length;
    }
    if (length > up.Size) { DropUpload(a, tx); throw new Fail(220); }
    return "<resumebinaryupload><status>0</status></resumebinaryupload>";
});

Web("/webrelay/finishbinaryupload/", async (a, q, ctx) =>
{
    string tx = q["tx"].ToString(), part = store.UploadPath(a.Id, tx) + ".part";
    var up = LoadUpload(a, tx) ?? throw new Fail(220);
    bool whole = new FileInfo(part).Length == up.Size;
    if (whole && q["efu"] == "1" && up.Sha != "")
        using (var fs = File.OpenRead(part)) whole = Convert.ToHexString(SHA512.HashData(fs)).Equals(up.Sha, StringComparison.OrdinalIgnoreCase);
    if (!whole) { DropUpload(a, tx); throw new Fail(220); }
    lock (store.Gate)
    {
        var t = store.TreeOf(a.Id);
        var p = t.Folder(up.Parent) ?? throw new Fail(218);
        var n = (t.Get(up.FileId) is { Folder: false } o ? o : null) ?? t.Child(p.Id, up.Display, false);
        if (n == null && t.Child(p.Id, up.Display, true) != null) throw new Fail(214);
        if (t.UsedBytes - (n?.Size ?? 0) + up.Size > capacity * MB) throw new Fail(224);
        n ??= t.Add(p.Id, false, up.Display, "");
        n.Attribute = up.Attribute;
        n.Size = up.Size;
        n.Sha = up.Sha;
        n.HeadVersion++;
        n.Modified = SyncTime(up.Attribute) ?? Store.Now();
        File.Move(part, store.Blob(a.Id, n.Id), true);
        File.Delete(store.UploadPath(a.Id, tx) + ".json");
        t.Touch(n.Id);
        store.Save(a.Id);
        return $"<finishbinaryupload><status>0</status><fileid>{n.Id}</fileid></finishbinaryupload>";
    }
});

await app.StartAsync();
Console.WriteLine($"CloudService ready {string.Join(" ", app.Urls)} cert {pem}");
await app.WaitForShutdownAsync();
return 0;

// ---- helpers ----

string Browse(Call c)
{
    var (a, t) = Need(c);
    var f = t.Folder(c.L("folderid")) ?? throw new Fail(218);
    var kids = t.Children(f.Id).ToList();
    string privilege = c.V("showprivilege") == "1" ? "<privilege>FF</privilege>" : "";
    var sb = new StringBuilder($"<browse><status>0</status><scrip>{t.Seq}</scrip><page><pageno>1</pageno><pagesize>{kids.Count}</pagesize>"
        + $"<hasnextpage>0</hasnextpage><totalcount>{kids.Count}</totalcount></page>");
    foreach (var n in kids.Where(n => n.Folder))
        sb.Append($"<folder><id>{n.Id}</id><display>{n.Display}</display><attribute>{n.Attribute}</attribute><createdtime>{n.Created}</createdtime>"
            + $"<lastmodifiedtime>{n.Modified}</lastmodifiedtime><isorigdeleted>0</isorigdeleted>{privilege}</folder>");
    foreach (var n in kids.Where(n => !n.Folder))
        sb.Append($"<file><id>{n.Id}</id><display>{n.Display}</display><attribute>{n.Attribute}</attribute><size>{n.Size}</size>"
            + $"<createdtime>{n.Created}</createdtime><lastmodifiedtime>{n.Modified}</lastmodifiedtime><headversion>{n.HeadVersion}</headversion>{privilege}</file>");
    return sb.Append("</browse>").ToString();
}

// The signed-in account of an info-relay call; a userid naming someone else is not served.
(Account, Tree) Need(Call c)
{
    var a = store.OfToken(c.V("token")) ?? throw new Fail(2);
    if (c.V("userid") != "" && !c.V("userid").Equals(a.Id, StringComparison.OrdinalIgnoreCase)) throw new Fail(245);
    return (a, store.TreeOf(a.Id));
}

Node Entry(Call c, Tree t, bool folder)
{
    var n = t.Get(c.L("id"));
    if (n == null || n.Folder != folder) throw new Fail(218);
    if (n.Id < 0 || n.Id == t.SyncFolder) throw new Fail(245);
    return n;
}

// Portal calls of the home-cloud library: userid and the password's MD5 (passwd or password).
Account Portal(Call c) => store.Check(c.V("userid"), c.Pw) ?? throw new Fail(2);

Area Owned(Call c, Account a)
{
    var area = home.Areas.FirstOrDefault(x => x.Id == c.V("attachableareaid")) ?? throw new Fail(260);
    return area.Owner == a.Id ? area : throw new Fail(5);
}

// The device of an AAE call, by its cusid, device ticket (and user ticket when sent) while the
// ticket lives; the deviceid the call names must be that device.
Device Ticket(Call c, bool named = true)
{
    var d = home.Devices.FirstOrDefault(x => x.Ticket != "" && x.Ticket == c.V("deviceticket"));
    if (d == null || home.Cusid(d.User) != c.V("cusid") || d.Seen + TicketLife < Store.Now() || c.X["userticket"] != null && c.V("userticket") != d.UserTicket)
        throw new Fail(1, "authentication failed");
    return !named || d.Is(c.V("deviceid")) ? d : throw new Fail(3, "no such device");
}

void Seen(Device d, Call c)
{
    d.Seen = Store.Now();
    d.Ip = c.Ctx.Connection.RemoteIpAddress?.MapToIPv4().ToString() ?? "";
    store.SaveHome();
}

// A device not heard from within the timeout is asleep (4) when it was online with a wake-capable
// adapter, else offline (0).
string State(Device d) => d.Seen + deviceTimeout >= Store.Now() ? d.Status
    : d.Status == "2" && (d.Desc.Contains("realtek") || d.Desc.Contains("intel")) ? "4" : "0";

string Package() => $"<package><display>{E(package)}</display><maxfilesize>{maxFileSize}</maxfilesize><maxbackuppc>{maxBackupPc}</maxbackuppc><capacity>{capacity}</capacity></package>";

// Info-relay style call: an XML body (or one encrypted with SimpleEncrypt), a reply under the
// request's root element.
// A failure carries an errordesc when it has one (the AAE's do, and so does any error there).
void Api(string path, Func<Call, string> handle, bool aes = false) => app.MapPost(path, async (HttpContext ctx) =>
{
    string body = await new StreamReader(ctx.Request.Body, Encoding.UTF8).ReadToEndAsync(), root = "status", reply;
    bool encrypted = body.Trim() != "" && !body.TrimStart().StartsWith('<');
    try
    {
        if (encrypted) body = aes ? Aes128(body.Trim(), false) : cipher.StringDecrypt(body.Trim());
        var doc = new XmlDocument { XmlResolver = null };
        doc.LoadXml(body);
        root = doc.DocumentElement!.Name;
        lock (store.Gate) reply = handle(new Call(doc.DocumentElement, ctx));
    }
    catch (Exception e)
    {
        if (e is not Fail) Console.Error.WriteLine($"{path}: {e.Message}");
        var f = e as Fail ?? new Fail(999, path.StartsWith("/aae/") ? e.Message : "");
        reply = $"<{root}><status>{f.Status}</status>{(f.Desc != "" ? $"<errordesc>{E(f.Desc)}</errordesc>" : "")}</{root}>";
    }
    Log(ctx, reply);
    return Results.Text(encrypted ? (aes ? Aes128(reply, true) : cipher.StringEncrypt(reply)) : reply, "text/xml; charset=utf-8", Encoding.UTF8);
});

// Web-relay call: token in tk, parameters in the query; a token the service doesn't know gets 403.
void Web(string path, Func<Account, IQueryCollection, HttpContext, Task<string>> handle) => app.MapMethods(path, ["GET", "POST"], async (HttpContext ctx) =>
{
    string root = path.Split('/', StringSplitOptions.RemoveEmptyEntries)[^1], reply;
    var a = store.OfToken(ctx.Request.Query["tk"].ToString());
    if (a == null) { Log(ctx, "403"); return Results.StatusCode(403); }
    try { reply = await handle(a, ctx.Request.Query, ctx); }
    catch (Fail f) { reply = $"<{root}><status>{f.Status}</status></{root}>"; }
    catch (Exception e) { Console.Error.WriteLine($"{path}: {e.Message}"); reply = $"<{root}><status>999</status></{root}>"; }
    Log(ctx, reply);
    return Results.Text(reply, "text/xml; charset=utf-8", Encoding.UTF8);
});

Upload? LoadUpload(Account a, string tx)
{
    string f = store.UploadPath(a.Id, tx) + ".json";
    return Regex.IsMatch(tx ?? "", "^[0-9a-f]{32}$") && File.Exists(f) ? JsonSerializer.Deserialize<Upload>(File.ReadAllText(f)) : null;
}

void DropUpload(Account a, string tx)
{
    File.Delete(store.UploadPath(a.Id, tx) + ".json");
    File.Delete(store.UploadPath(a.Id, tx) + ".part");
}

// The attribute block is stored as sent when it is well-formed XML.
static string Attribute(string? inner)
{
    try { new XmlDocument().LoadXml("<a>" + inner + "</a>"); return inner ?? ""; } catch { return ""; }
}

static long? SyncTime(string attribute)
{
    var d = new XmlDocument();
    d.LoadXml("<a>" + attribute + "</a>");
    return long.TryParse(d.DocumentElement!["x-timeforsynccheck"]?.InnerText, out var v) ? v : null;
}

static string E(string s) => SecurityElement.Escape(s);

static string Time(long unix) => DateTimeOffset.FromUnixTimeSeconds(unix).UtcDateTime.ToString("yyyy-MM-dd HH:mm:ss");

// newregister2's cipher: AES-128, ECB, PKCS7, key UTF-8 "AES_KEY_16_BYTES", Base64 text.
static string Aes128(string text, bool encrypt)
{
    using var aes = Aes.Create();
    aes.Key = Encoding.UTF8.GetBytes("AES_KEY_16_BYTES");
    return encrypt ? Convert.ToBase64String(aes.EncryptEcb(Encoding.UTF8.GetBytes(text), PaddingMode.PKCS7))
        : Encoding.UTF8.GetString(aes.DecryptEcb(Convert.FromBase64String(text), PaddingMode.PKCS7));
}

static void Log(HttpContext ctx, string reply) =>
    Console.WriteLine($"{ctx.Request.Method} {ctx.Request.Path} {(Regex.Match(reply, "<status>([^<]*)</status>") is { Success: true } m ? m.Groups[1].Value : reply)}");

// A self-signed certificate for 127.0.0.1, kept as cert.pem/key.pem in the data folder and reused
// while it is valid, so a store that trusted it once goes on trusting it.
static X509Certificate2 Certificate(string dir)
{
    string certFile = Path.Combine(dir, "cert.pem"), keyFile = Path.Combine(dir, "key.pem");
    if (File.Exists(certFile) && File.Exists(keyFile))
    {
        var old = X509Certificate2.CreateFromPemFile(certFile, keyFile);
        if (old.NotAfter > DateTime.Now.AddDays(1)) return old;
    }
    using var rsa = RSA.Create(2048);
    // A subject of its own for each certificate: cert-sync files roots by subject hash, and a new
    // one under an old hash is lost when the old one is dropped.
    var req = new CertificateRequest($"CN=127.0.0.1, OU={Convert.ToHexString(RandomNumberGenerator.GetBytes(6))}", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
    var san = new SubjectAlternativeNameBuilder();
    san.AddIpAddress(IPAddress.Loopback);
    san.AddDnsName("127.0.0.1");
    san.AddDnsName("localhost");
    req.CertificateExtensions.Add(san.Build());
    req.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
    req.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.KeyCertSign, true));
    req.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension([new Oid("1.3.6.1.5.5.7.3.1")], false));
    req.CertificateExtensions.Add(new X509SubjectKeyIdentifierExtension(req.PublicKey, false));
    using var made = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(5));
    File.WriteAllText(certFile, made.ExportCertificatePem());
    File.WriteAllText(keyFile, rsa.ExportPkcs8PrivateKeyPem());
    return X509Certificate2.CreateFromPemFile(certFile, keyFile);
}

sealed class Fail(int status, string desc = "") : Exception
{
    public readonly int Status = status;
    public readonly string Desc = desc;
}

sealed record Call(XmlElement X, HttpContext Ctx)
{
    public string Host => Ctx.Request.Host.Value!;
    public string V(string name) => X[name]?.InnerText.Trim() ?? "";
    public string Pw => V(X["hashpwd"] != null ? "hashpwd" : X["password"] != null ? "password" : "passwd");
    public long L(string name) => long.TryParse(V(name), out var v) ? v : throw new Fail(218);
}
