// Stand-in for the maker's cloud service that the sync program talks to: the portal, the service
// gateway, the info relay and the web relay, all on one HTTPS port on 127.0.0.1. It signs in the
// accounts it is started with, keeps their folders and files under the data folder (Store.cs) and
// answers in the XML forms the client parses. Request bodies that are not XML arrive encrypted
// with the products' SimpleEncrypt; the reply to such a request is encrypted the same way.
//
//   dotnet CloudService.dll --data DIR [--port N]... --account ID:PASSWORD[:ACCESSCODE]...
//     [--pem FILE] [--must-reset ID]... [--capacity MB] [--maxfilesize MB] [--maxbackuppc N]
//     [--package NAME] [--syncinterval SECONDS] [--whitelist EXTS | --blacklist EXTS]
using System.Net;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Xml;
using Microsoft.AspNetCore.Server.Kestrel.Core;

string data = "", pem = "", package = "Standard", whitelist = "", blacklist = "";
long capacity = 10240, maxFileSize = 1024, maxBackupPc = 3, syncInterval = 30;
var ports = new List<int>();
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
            default: throw new ArgumentException("unknown option " + args[i - 1]);
        }
    }
    if (data == "") throw new ArgumentException("--data is required");
}
catch (Exception e)
{
    Console.Error.WriteLine("CloudService: " + e.Message);
    Console.Error.WriteLine("usage: CloudService --data DIR [--port N]... --account ID:PASSWORD[:ACCESSCODE]... [--pem FILE] [--must-reset ID]... [--capacity MB] [--maxfilesize MB] [--maxbackuppc N] [--package NAME] [--syncinterval S] [--whitelist EXTS | --blacklist EXTS]");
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
const long MB = 1048576;

var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.Services.Configure<HostOptions>(o => o.ShutdownTimeout = TimeSpan.FromSeconds(2));
builder.WebHost.ConfigureKestrel(k =>
{
    k.Limits.MaxRequestBodySize = null;
    foreach (int port in ports)
        k.Listen(IPAddress.Loopback, port, l => { l.Protocols = HttpProtocols.Http1; l.UseHttps(cert); });
});
var app = builder.Build();

// ---- portal and service gateway (plain XML from AAA; getinfo comes through the info-relay wrapper) ----

Api("/member/requestservicegateway/", c =>
{
    if (store.Check(c.V("userid"), c.V("hashpwd")) == null) throw new Fail(2);
    return $"<requestservicegateway><status>0</status><servicegateway>https://{c.Host}</servicegateway></requestservicegateway>";
});

Api("/member/requesttoken/", c =>
{
    var a = store.Check(c.V("userid"), c.V("hashpwd")) ?? throw new Fail(2);
    if (a.MustReset) throw new Fail(20);
    return $"<aaa><status>0</status><token>{store.Token(a, c.V("token"))}</token><inforelay>{c.Host}</inforelay><webrelay>{c.Host}</webrelay>"
        + $"<filerelay>{c.Host}</filerelay>{Package()}</aaa>";
});

// Home cloud: the client adds its own SSL port to each relay host.
Api("/member/obtaintoken/", c =>
{
    var a = store.Find(c.V("userid"));
    if (a == null || a.AccessCode == "" || a.AccessCode != c.V("accesscode")) throw new Fail(2);
    string h = c.Ctx.Request.Host.Host;
    return $"<obtaintoken><status>0</status><token>{store.Token(a, "")}</token><inforelay>{h}</inforelay><webrelay>{h}</webrelay><filerelay>{h}</filerelay>{Package()}</obtaintoken>";
});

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

string Package() => $"<package><display>{E(package)}</display><maxfilesize>{maxFileSize}</maxfilesize><maxbackuppc>{maxBackupPc}</maxbackuppc><capacity>{capacity}</capacity></package>";

// Info-relay style call: an XML body (or one encrypted with SimpleEncrypt), a reply under the
// request's root element.
void Api(string path, Func<Call, string> handle) => app.MapPost(path, async (HttpContext ctx) =>
{
    string body = await new StreamReader(ctx.Request.Body, Encoding.UTF8).ReadToEndAsync(), root = "status", reply;
    bool encrypted = body.Trim() != "" && !body.TrimStart().StartsWith('<');
    try
    {
        if (encrypted) body = cipher.StringDecrypt(body.Trim());
        var doc = new XmlDocument { XmlResolver = null };
        doc.LoadXml(body);
        root = doc.DocumentElement!.Name;
        lock (store.Gate) reply = handle(new Call(doc.DocumentElement, ctx));
    }
    catch (Fail f) { reply = $"<{root}><status>{f.Status}</status></{root}>"; }
    catch (Exception e) { Console.Error.WriteLine($"{path}: {e.Message}"); reply = $"<{root}><status>999</status></{root}>"; }
    Log(ctx, reply);
    return Results.Text(encrypted ? cipher.StringEncrypt(reply) : reply, "text/xml; charset=utf-8", Encoding.UTF8);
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

sealed class Fail(int status) : Exception
{
    public readonly int Status = status;
}

sealed record Call(XmlElement X, HttpContext Ctx)
{
    public string Host => Ctx.Request.Host.Value!;
    public string V(string name) => X[name]?.InnerText.Trim() ?? "";
    public long L(string name) => long.TryParse(V(name), out var v) ? v : throw new Fail(218);
}
