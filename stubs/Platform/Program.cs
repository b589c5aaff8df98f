// Stand-in for the messaging platform's HTTP API (access token, custom message send, web sign-in,
// pay unified order) and for the SOAP service ws_for_wechat (Insert_Cust_Register_detail).
// Usage: Platform <port> <data folder>. Settings in <data>/platform.conf (written with defaults when
// missing); the user the sign-in signs in is read from <data>/signin_openid.txt at each sign-in.
// What it receives lands in <data>/outbox.jsonl, orders.jsonl and bookings.jsonl.
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Xml.Linq;

// Serves a local imitation of the messaging platform's API over HTTP on 127.0.0.1. Credentials
// come from platform.conf, and issued access tokens and sign-in codes live in memory only. Each
// accepted message, order and booking is appended as one JSON line under the data folder, with
// file writes serialized by lockObj. Requests are checked field by field and answered with
// errcode/errmsg JSON, signed pay XML or SOAP envelopes.
var port = args.Length > 0 ? args[0] : "8081";
var data = Path.GetFullPath(args.Length > 1 ? args[1] : "platform-data");
Directory.CreateDirectory(data);
var conf = Path.Combine(data, "platform.conf");
if (!File.Exists(conf))
    File.WriteAllText(conf, "# app <app id> <secret>  (one line per service account)\n# mch <merchant id> <merchant key>\n" +
        "app YOUR_APP_ID YOUR_APP_SECRET\napp YOUR_APPLE_APP_ID YOUR_APPLE_APP_SECRET\nmch YOUR_MCH_ID YOUR_API_KEY\n");
var apps = new Dictionary<string, string>();
var mchs = new Dictionary<string, string>();
foreach (var l in File.ReadAllLines(conf).Select(l => l.Split(' ', StringSplitOptions.RemoveEmptyEntries)))
    if (l.Length == 3 && l[0] == "app") apps[l[1]] = l[2];
    else if (l.Length == 3 && l[0] == "mch") mchs[l[1]] = l[2];

var tokens = new ConcurrentDictionary<string, (string App, DateTime Until)>();
var codes = new ConcurrentDictionary<string, (string App, string OpenId, string Scope, DateTime Until)>();
var lockObj = new object();
var jsonOpt = new JsonSerializerOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };

string Id(int n) => RandomNumberGenerator.GetString("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789", n);
string Now() => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
void Append(string file, string line) { lock (lockObj) File.AppendAllText(Path.Combine(data, file), line + "\n"); }
void Keep(string file, object o) => Append(file, JsonSerializer.Serialize(o, jsonOpt));
IResult Err(int code, string msg) => Results.Json(new { errcode = code, errmsg = msg });
IResult CheckApp(string appid, string secret) =>
    string.IsNullOrEmpty(appid) ? Err(41002, "appid missing") : !apps.ContainsKey(appid) ? Err(40013, "invalid appid")
    : string.IsNullOrEmpty(secret) ? Err(41004, "appsecret missing") : apps[appid] != secret ? Err(40125, "invalid appsecret") : null;
async Task<string> Body(HttpRequest r) => await new StreamReader(r.Body, Encoding.UTF8).ReadToEndAsync();

var builder = WebApplication.CreateSlimBuilder();
builder.WebHost.UseUrls($"http://127.0.0.1:{port}");
builder.Logging.SetMinimumLevel(LogLevel.Warning);
var app = builder.Build();

app.MapGet("/cgi-bin/token", (string grant_type, string appid, string secret) =>
{
    if (grant_type != "client_credential") return Err(40002, "invalid grant_type");
    var bad = CheckApp(appid, secret);
    if (bad != null) return bad;
    var token = Id(64);
    // Every token issued here stays valid for its full 7200 seconds, even after a newer one is
    // issued, whereas the platform retires an earlier token shortly after a new one is fetched.
    tokens[token] = (appid, DateTime.Now.AddSeconds(7200));
    return Results.Json(new { access_token = token, expires_in = 7200 });
});

app.MapPost("/cgi-bin/message/custom/send", async (HttpRequest req, string access_token) =>
{
    if (string.IsNullOrEmpty(access_token)) return Err(41001, "access_token missing");
    if (!tokens.TryGetValue(access_token, out var tk)) return Err(40001, "invalid credential, access_token is invalid or not latest");
    if (tk.Until < DateTime.Now) return Err(42001, "access_token expired");
    var body = await Body(req);
    if (body.Trim() == "") return Err(44002, "empty post data");
    JsonElement j;
    try { j = JsonDocument.Parse(body).RootElement; } catch (JsonException) { return Err(47001, "data format error"); }
    string Str(JsonElement e, string name) =>
        e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
    var touser = Str(j, "touser");
    if (string.IsNullOrEmpty(touser)) return Err(40003, "invalid openid");
    if (Str(j, "msgtype") != "text") return Err(40008, "invalid message type");
    var content = j.TryGetProperty("text", out var text) ? Str(text, "content") : null;
    if (string.IsNullOrEmpty(content)) return Err(44004, "empty content");
    Keep("outbox.jsonl", new { time = Now(), appid = tk.App, touser, content });
    return Err(0, "ok");
});

// Web sign-in: the stand-in plays the phone client and signs in the user named in signin_openid.txt;
// with none named, the code it hands back resolves to no user.
app.MapGet("/connect/oauth2/authorize", (string appid, string redirect_uri, string response_type, string scope, string state) =>
{
    if (appid == null || !apps.ContainsKey(appid)) return Results.BadRequest("invalid appid");
    if (string.IsNullOrEmpty(redirect_uri) || response_type != "code") return Results.BadRequest("invalid redirect_uri or response_type");
    if (scope != "snsapi_base" && scope != "snsapi_userinfo") return Results.BadRequest("invalid scope");
    var f = Path.Combine(data, "signin_openid.txt");
    var openid = File.Exists(f) ? File.ReadAllText(f).Trim() : "";
    var code = Id(32);
    if (openid != "") codes[code] = (appid, openid, scope, DateTime.Now.AddMinutes(5));
    var sep = redirect_uri.Contains('?') ? "&" : "?";
    return Results.Redirect($"{redirect_uri}{sep}code={code}&state={Uri.EscapeDataString(state ?? "")}");
});

app.MapGet("/sns/oauth2/access_token", (string appid, string secret, string code, string grant_type) =>
{
    var bad = CheckApp(appid, secret);
    if (bad != null) return bad;
    if (grant_type != "authorization_code") return Err(40002, "invalid grant_type");
    if (string.IsNullOrEmpty(code) || !codes.TryGetValue(code, out var c) || c.App != appid || !codes.TryRemove(code, out _) || c.Until < DateTime.Now)
        return Err(40029, "invalid code");
    // The user access token and refresh token handed out here are not stored, so no later call can
    // use them.
    return Results.Json(new { access_token = Id(64), expires_in = 7200, refresh_token = Id(64), openid = c.OpenId, scope = c.Scope });
});

// Pay: signed XML in, an order that stays unpaid (NOTPAY), signed XML out.
string Sign(IEnumerable<KeyValuePair<string, string>> f, string key)
{
    var s = string.Join("&", f.Where(p => p.Key != "sign" && p.Value != "").OrderBy(p => p.Key, StringComparer.Ordinal)
        .Select(p => p.Key + "=" + p.Value)) + "&key=" + key;
    // MD5 is used whatever sign_type says, whereas the platform's pay API signs with HMAC-SHA256
    // when sign_type asks for it.
    return Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(s)));
}
IResult PayXml(Dictionary<string, string> f) =>
    Results.Text("<xml>" + string.Concat(f.Select(p => $"<{p.Key}><![CDATA[{p.Value}]]></{p.Key}>")) + "</xml>", "text/xml", Encoding.UTF8);
IResult PayFail(string msg) => PayXml(new() { ["return_code"] = "FAIL", ["return_msg"] = msg });

app.MapPost("/pay/unifiedorder", async (HttpRequest req) =>
{
    Dictionary<string, string> f;
    try { f = XElement.Parse(await Body(req)).Elements().ToDictionary(e => e.Name.LocalName, e => e.Value); }
    catch (Exception) { return PayFail("XML格式错误"); }
    var need = new[] { "appid", "mch_id", "nonce_str", "sign", "body", "out_trade_no", "total_fee", "spbill_create_ip", "notify_url", "trade_type" };
    if (f.GetValueOrDefault("trade_type") == "JSAPI") need = [.. need, "openid"];
    var missing = need.FirstOrDefault(n => string.IsNullOrEmpty(f.GetValueOrDefault(n)));
    if (missing != null) return PayFail("缺少参数" + missing);
    if (!apps.ContainsKey(f["appid"])) return PayFail("appid不存在");
    if (!mchs.TryGetValue(f["mch_id"], out var key)) return PayFail("mch_id参数格式错误");
    if (!string.Equals(Sign(f, key), f["sign"], StringComparison.OrdinalIgnoreCase)) return PayFail("签名错误");
    if (!int.TryParse(f["total_fee"], out var fee) || fee <= 0) return PayFail("total_fee参数格式错误");
    var prepay = "wx" + DateTime.Now.ToString("yyyyMMddHHmmss") + Id(18);
    bool taken;
    lock (lockObj)
    {
        var orders = Path.Combine(data, "orders.jsonl");
        taken = File.Exists(orders) && File.ReadLines(orders).Select(l => JsonDocument.Parse(l).RootElement)
            .Any(o => o.GetProperty("mch_id").GetString() == f["mch_id"] && o.GetProperty("out_trade_no").GetString() == f["out_trade_no"]);
        if (!taken)
            File.AppendAllText(orders, JsonSerializer.Serialize(new { time = Now(), prepay_id = prepay, appid = f["appid"], mch_id = f["mch_id"],
                out_trade_no = f["out_trade_no"], total_fee = fee, body = f["body"], openid = f.GetValueOrDefault("openid"), trade_type = f["trade_type"], trade_state = "NOTPAY" }, jsonOpt) + "\n");
    }
    var r = new Dictionary<string, string> { ["return_code"] = "SUCCESS", ["return_msg"] = "OK", ["appid"] = f["appid"], ["mch_id"] = f["mch_id"], ["nonce_str"] = Id(16) };
    if (taken) { r["result_code"] = "FAIL"; r["err_code"] = "INVALID_REQUEST"; r["err_code_des"] = "201 商户订单号重复"; }
    else { r["result_code"] = "SUCCESS"; r["prepay_id"] = prepay; r["trade_type"] = f["trade_type"]; }
    r["sign"] = Sign(r, key);
    return PayXml(r);
});

// SOAP 1.1 service ws_for_wechat, namespace http://tempuri.org/.
XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/", tns = "http://tempuri.org/";
IResult Soap(XElement body, int status = 200) => Results.Text("<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
    new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", soap), new XElement(soap + "Body", body)).ToString(SaveOptions.DisableFormatting),
    "text/xml; charset=utf-8", Encoding.UTF8, status);

app.MapPost("/ws_for_wechat.asmx", async (HttpRequest req) =>
{
    var action = req.Headers["SOAPAction"].ToString().Trim('"');
    XElement op;
    try { op = XDocument.Parse(await Body(req)).Root.Element(soap + "Body")?.Elements().FirstOrDefault(); }
    catch (Exception) { op = null; }
    if (action != tns.NamespaceName + "Insert_Cust_Register_detail" || op?.Name != tns + "Insert_Cust_Register_detail")
        return Soap(new XElement(soap + "Fault", new XElement("faultcode", "soap:Client"),
            new XElement("faultstring", "Server did not recognize the value of HTTP Header SOAPAction: " + action)), 500);
    string Child(XElement e, string name) => e.Elements().FirstOrDefault(c => c.Name.LocalName == name)?.Value ?? "";
    var entries = op.Descendants().Where(e => e.Name.LocalName == "DictionaryEntry").GroupBy(e => Child(e, "Key"))
        .ToDictionary(g => g.Key, g => Child(g.First(), "Value"));
    var ok = new[] { "RD_SERIAL_NO", "RD_PHONE", "RD_WECHAT_ID", "RD_USER_NAME", "RD_CENTER", "RD_TYPE" }
        .All(k => entries.TryGetValue(k, out var v) && v.Trim() != "");
    if (ok) Keep("bookings.jsonl", new { time = Now(), fields = entries });
    return Soap(new XElement(tns + "Insert_Cust_Register_detailResponse",
        new XElement(tns + "Insert_Cust_Register_detailResult", ok ? "true" : "false")));
});

app.Run();
