// Stand-in for the maker's cloud service: the store behind it. It keeps the accounts the service is
// started with and those newregister creates, their sign-in tokens, for each account a tree of
// folders and files with numeric ids and change sequences, and the home-cloud areas and devices,
// all under the data folder:
//   tokens.json                      token -> account id
//   accounts.json                    the accounts newregister created
//   homecloud.json                   areas and device profiles (HomeCloud.cs)
//   accounts/<id>/tree.json          the tree (nodes, next id, change counter, tracked folders)
//   accounts/<id>/files/<fileid>     the bytes of each file
//   accounts/<id>/uploads/<transid>  an unfinished upload (.json what it is, .part the bytes so far)
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;

// Hash: the lower-case MD5 hex of the password, as newregister sends it; "" for the accounts the
// service is started with, whose password is given.
sealed record Account(string Id, string Password, string AccessCode, bool MustReset, string Hash = "", string Email = "")
{
    [JsonIgnore] public string PwHash => Hash != "" ? Hash : Store.Md5Hex(Password);
}

sealed class Node
{
    public long Id { get; set; }
    public long Parent { get; set; }
    public bool Folder { get; set; }
    public string Display { get; set; } = "";     // the name as the client sent it (Base64 of UTF-8)
    public string Attribute { get; set; } = "";   // inner XML of <attribute>, as the client sent it
    public long Size { get; set; }
    public long Created { get; set; }             // unix seconds
    public long Modified { get; set; }            // unix seconds
    public int HeadVersion { get; set; }
    public long Seq { get; set; }                 // folders: change sequence of the subtree
    public string Sha { get; set; } = "";         // files: SHA-512 of the bytes, lower-case hex
    public string ComputerSeq { get; set; } = "";
}

sealed class Tree
{
    public const long BackupRoot = -3, SpecialRoot = -5;
    public long NextId { get; set; } = 1001;
    public long Seq { get; set; }
    public long SyncFolder { get; set; }
    public List<long> Tracked { get; set; } = new();
    public bool BonusApplied { get; set; }
    public Dictionary<long, Node> Nodes { get; set; } = new();

    public Node? Get(long id) => Nodes.TryGetValue(id, out var n) ? n : null;
    public Node? Folder(long id) => Get(id) is { Folder: true } n ? n : null;
    public IEnumerable<Node> Children(long id) => Nodes.Values.Where(n => n.Parent == id && n.Id != id).OrderBy(n => n.Id);
    public Node? Child(long parent, string display, bool? folder) =>
        Children(parent).FirstOrDefault(n => (folder == null || n.Folder == folder)
            && string.Equals(Store.Name(n.Display), Store.Name(display), StringComparison.OrdinalIgnoreCase));
    public long UsedBytes => Nodes.Values.Where(n => !n.Folder).Sum(n => n.Size);

    public Node Add(long parent, bool folder, string display, string attribute)
    {
        long now = Store.Now();
        var n = new Node { Id = NextId++, Parent = parent, Folder = folder, Display = display, Attribute = attribute, Created = now, Modified = now };
        Nodes[n.Id] = n;
        return n;
    }

    // Moves the change sequence of the node and of every folder above it.
    public void Touch(long id)
    {
        long s = ++Seq;
        for (var n = Get(id); n != null; n = n.Id == n.Parent ? null : Get(n.Parent))
            if (n.Folder) n.Seq = s;
    }

    public bool IsUnder(long id, long ancestor)
    {
        for (var n = Get(id); n != null; n = n.Id == n.Parent ? null : Get(n.Parent))
            if (n.Id == ancestor) return true;
        return false;
    }

    public List<Node> Subtree(long id)
    {
        var all = new List<Node>();
        if (Get(id) is Node n) { all.Add(n); foreach (var c in Children(id).ToList()) all.AddRange(Subtree(c.Id)); }
        return all;
    }
}

sealed class Upload
{
    public long Parent { get; set; }
    public string Display { get; set; } = "";
    public string Attribute { get; set; } = "";
    public long Size { get; set; }
    public string Sha { get; set; } = "";
    public long FileId { get; set; }
}

sealed class Store
{
    public readonly object Gate = new();
    readonly string root;
    readonly Dictionary<string, Account> accounts;
    readonly Dictionary<string, string> tokens;
    readonly Dictionary<string, Tree> trees = new(StringComparer.OrdinalIgnoreCase);
    readonly List<Account> registered;
    public readonly HomeCloud Home;

    public Store(string root, IEnumerable<Account> list)
    {
        this.root = root;
        accounts = list.ToDictionary(a => a.Id, StringComparer.OrdinalIgnoreCase);
        string tf = Path.Combine(root, "tokens.json"), af = Path.Combine(root, "accounts.json"), hf = Path.Combine(root, "homecloud.json");
        tokens = File.Exists(tf) ? JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(tf))! : new();
        registered = File.Exists(af) ? JsonSerializer.Deserialize<List<Account>>(File.ReadAllText(af))! : new();
        foreach (var a in registered) accounts.TryAdd(a.Id, a);
        Home = File.Exists(hf) ? JsonSerializer.Deserialize<HomeCloud>(File.ReadAllText(hf))! : new();
    }

    public static long Now() => DateTimeOffset.UtcNow.ToUnixTimeSeconds();

    public static string Name(string b64)
    {
        try { return Encoding.UTF8.GetString(Convert.FromBase64String(b64)); } catch { return b64; }
    }

    public static string Md5Hex(string s) => Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(s))).ToLowerInvariant();

    public static string NewId(int bytes) => Convert.ToHexString(RandomNumberGenerator.GetBytes(bytes)).ToLowerInvariant();

    public Account? Find(string id) => accounts.TryGetValue(id ?? "", out var a) ? a : null;

    // Sign-in: the client sends the lower-case MD5 hex of the password as hashpwd.
    public Account? Check(string id, string hashpwd) =>
        Find(id) is Account a && string.Equals(a.PwHash, hashpwd?.Trim(), StringComparison.OrdinalIgnoreCase) ? a : null;

    // Call with Gate held.
    public void Register(Account a)
    {
        accounts[a.Id] = a;
        registered.Add(a);
        Write(Path.Combine(root, "accounts.json"), JsonSerializer.Serialize(registered));
    }

    public void SaveHome() => Write(Path.Combine(root, "homecloud.json"), JsonSerializer.Serialize(Home));

    public string Token(Account a, string last)
    {
        lock (Gate)
        {
            if (!string.IsNullOrEmpty(last) && tokens.TryGetValue(last, out var u) && u == a.Id) return last;
            string t = NewId(16);
            tokens[t] = a.Id;
            Write(Path.Combine(root, "tokens.json"), JsonSerializer.Serialize(tokens));
            return t;
        }
    }

    public Account? OfToken(string token)
    {
        lock (Gate) return token != null && tokens.TryGetValue(token, out var u) ? Find(u) : null;
    }

    string Dir(string user) => Path.Combine(root, "accounts", Uri.EscapeDataString(user.ToLowerInvariant()));
    public string Blob(string user, long id) => Path.Combine(Dir(user), "files", id.ToString());
    public string UploadPath(string user, string tx) => Path.Combine(Dir(user), "uploads", tx);

    // Call with Gate held.
    public Tree TreeOf(string user)
    {
        if (trees.TryGetValue(user, out var t)) return t;
        string f = Path.Combine(Dir(user), "tree.json");
        if (File.Exists(f)) t = JsonSerializer.Deserialize<Tree>(File.ReadAllText(f))!;
        else
        {
            t = new Tree();
            t.Nodes[Tree.BackupRoot] = new Node { Id = Tree.BackupRoot, Parent = Tree.BackupRoot, Folder = true };
            t.Nodes[Tree.SpecialRoot] = new Node { Id = Tree.SpecialRoot, Parent = Tree.SpecialRoot, Folder = true };
            t.SyncFolder = t.Add(Tree.SpecialRoot, true, Convert.ToBase64String(Encoding.UTF8.GetBytes("MySyncFolder")), "").Id;
        }
        trees[user] = t;
        Directory.CreateDirectory(Path.Combine(Dir(user), "files"));
        Directory.CreateDirectory(Path.Combine(Dir(user), "uploads"));
        Save(user);
        return t;
    }

    public void Save(string user) => Write(Path.Combine(Dir(user), "tree.json"), JsonSerializer.Serialize(trees[user]));

    public void Remove(string user, Tree t, long id)
    {
        foreach (var n in t.Subtree(id))
        {
            t.Nodes.Remove(n.Id);
            File.Delete(Blob(user, n.Id));
        }
    }

    static void Write(string path, string text)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllText(path + ".tmp", text);
        File.Move(path + ".tmp", path, true);
    }
}
