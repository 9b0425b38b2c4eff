/*
 * Runs one rainfall-data job from a job folder and turns the job's request into tab-separated
 * result files. Main reads and deletes request.json, checks the local license, and dispatches on
 * the request mode to build a station list, an hourly series, annual maxima or frequency tables.
 * Hourly series come first from a hash-checked archive served by the licensed API and are then
 * filled from official agency web services, one calendar month per request. Every method shares
 * the static job, cache, token and note state that Main and CheckLocalLicense fill in. Progress is
 * written to progress.txt between steps, and a cancel file in the job folder stops the run.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using System.Xml.Linq;

/// <summary>
/// All state is static, so one process serves exactly one job; Main must set Job and Cache and
/// CheckLocalLicense must run before any Authorized call.
/// </summary>
public class RainfallBridge {
    private const string Api = "https://telravik.example/api/rainfall";
    /// <summary>
    /// The 16,000,000-character limit matches the byte limit that Post passes to Fetch.
    /// </summary>
    static readonly JavaScriptSerializer Json = new JavaScriptSerializer { MaxJsonLength = 16000000 };
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>
    /// Machine, LocalLicense and LegacyPlain are set by CheckLocalLicense, and Token is filled
    /// lazily by GetToken; Cache is a folder inside Job.
    /// </summary>
    static string Cache, Token, Machine, LocalLicense, LegacyPlain;
    /// <summary>
    /// Parsed request.json; keys read include mode, code, start, end, region, agency, apiCode and
    /// the per-service keys.
    /// </summary>
    static Dictionary<string, object> Req;
    /// <summary>
    /// Absolute job folder; all outputs, progress, the cancel flag and the cache live under it.
    /// </summary>
    static string Job;
    /// <summary>
    /// Messages collected during the run, later joined with CRLF into summary.txt,
    /// sorting-source.txt or similar. Note drops repeats, while direct Notes.Add calls do not.
    /// </summary>
    static readonly List<string> Notes = new List<string>();
    /// <summary>
    /// Once set, every later Official call in this run skips WAMIS and goes straight to the
    /// flood-control API.
    /// </summary>
    static bool WamisUnavailable;

    static void Note(string message) {
        if (!Notes.Contains(message)) Notes.Add(message);
    }

    /// <summary>
    /// One calendar day of hourly rainfall in mm.
    /// </summary>
    public sealed class Day {
        public DateTime Date;
        /// <summary>
        /// Index 0 holds hour 1 and index 23 holds hour 24; null means the hour is missing, not
        /// zero.
        /// </summary>
        public decimal?[] Values = new decimal?[24];
        /// <summary>
        /// Origin label written as the last TSV column; Hourly counts days by comparing these exact
        /// strings.
        /// </summary>
        public string Source;
    }

    static string Text(Dictionary<string, object> d, string key) {
        // A missing key or a null value gives "", so callers test for "" rather than null.
        object v; return d.TryGetValue(key, out v) && v != null ? Convert.ToString(v, Inv) : "";
    }
    /// <summary>
    /// Throws InvalidCastException when the JSON value is not an object.
    /// </summary>
    static Dictionary<string, object> Obj(object o) { return (Dictionary<string, object>)o; }
    /// <summary>
    /// Writes to a uniquely named temp file beside the target and then swaps it in, so readers
    /// never see a half-written target.
    /// </summary>
    static void Atomic(string path, byte[] bytes) {
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        string tmp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        File.WriteAllBytes(tmp, bytes);
        // File.Replace needs an existing destination, so a first write falls back to File.Move.
        if (File.Exists(path)) File.Replace(tmp, path, null); else File.Move(tmp, path);
    }
    static void Write(string path, string value) {
        Atomic(path, new UTF8Encoding(false).GetBytes(value));
    }
    /// <summary>
    /// Lower-case hex with no separators, the same form as the sha256 fields it is compared
    /// against.
    /// </summary>
    static string Hash(byte[] data) {
        using (SHA256 sha = SHA256.Create())
            return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").ToLowerInvariant();
    }
    /// <summary>
    /// Each progress update is also the cancellation checkpoint: a file named "cancel" in the job
    /// folder aborts the run here, and Main turns that into exit code 3.
    /// </summary>
    static void Status(string value) {
        if (File.Exists(Path.Combine(Job, "cancel"))) throw new OperationCanceledException();
        Write(Path.Combine(Job, "progress.txt"), value);
    }
    /// <summary>
    /// Downloads a URL into memory, with a POST JSON body when body is not null, and fails once
    /// more than limit bytes have been read.
    /// </summary>
    static byte[] Fetch(string url, byte[] body, int limit) {
        Uri u = new Uri(url);
        // Only https is accepted, except that the WAMIS host may also be reached over plain http.
        if (u.Scheme != "https" && u.Host != "www.wamis.go.kr") throw new Exception("지원하지 않는 자료 주소입니다.");
        HttpWebRequest req = (HttpWebRequest)WebRequest.Create(u);
        // With redirects off, a 3xx response comes back as a normal response and is rejected by
        // the status check below.
        req.Timeout = 30000; req.ReadWriteTimeout = 30000; req.AllowAutoRedirect = false;
        req.UserAgent = "TelraVik-Rainfall/1.0";
        if (body != null) { req.Method = "POST"; req.ContentType = "application/json";
            using (Stream s = req.GetRequestStream()) s.Write(body, 0, body.Length); }
        using (HttpWebResponse response = (HttpWebResponse)req.GetResponse()) {
            if (response.StatusCode != HttpStatusCode.OK) throw new Exception("자료 서버 응답을 확인할 수 없습니다.");
            using (Stream s = response.GetResponseStream()) using (MemoryStream ms = new MemoryStream()) {
                byte[] buffer = new byte[65536]; int r;
                while ((r = s.Read(buffer, 0, buffer.Length)) > 0) {
                    // Checked before writing, so the buffer never grows beyond limit; for example,
                    // with a limit of 100,000 and 98,000 bytes already held, a 4,000-byte read
                    // throws.
                    if (ms.Length + r > limit) throw new Exception("자료 크기가 제한을 초과했습니다.");
                    ms.Write(buffer, 0, r);
                }
                return ms.ToArray();
            }
        }
    }
    /// <summary>
    /// Sends body as UTF-8 JSON and expects a JSON object in reply.
    /// </summary>
    static Dictionary<string, object> Post(string url, Dictionary<string, object> body) {
        return Obj(Json.DeserializeObject(Encoding.UTF8.GetString(Fetch(url, Encoding.UTF8.GetBytes(Json.Serialize(body)), 16000000))));
    }
    /// <summary>
    /// Invokes a public static method by name; an unknown name makes GetMethod return null and the
    /// Invoke call throw.
    /// </summary>
    static object Call(Type type, string method, params object[] args) {
        return type.GetMethod(method, BindingFlags.Public | BindingFlags.Static).Invoke(null, args);
    }
    /// <summary>
    /// Loads the license library from the application folder by reflection and fills Machine,
    /// LocalLicense and, for old-format licenses, LegacyPlain.
    /// </summary>
    static void CheckLocalLicense() {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        // Dependencies of the reflected library are resolved from the same base folder; returning
        // null lets normal probing fail.
        AppDomain.CurrentDomain.AssemblyResolve += (sender, e) => {
            string candidate = Path.Combine(dir, new AssemblyName(e.Name).Name + ".dll");
            return File.Exists(candidate) ? Assembly.LoadFrom(candidate) : null;
        };
        Assembly asm = Assembly.LoadFrom(Path.Combine(dir, "TelraVik.Common.dll"));
        Type helper = asm.GetType("TelraVik.Common.TelraVik.Common.LicenseHelper", true);
        Type validator = asm.GetType("TelraVik.Common.TelraVik.Common.LicenseValidator", true);
        // Two checks in order: a valid local license, then a license type from the allowed list of
        // four.
        if (!(bool)Call(validator, "VerifyLocalLicense")) throw new Exception("현재 PC의 유효한 TelraVik 라이선스가 필요합니다.");
        string type = Convert.ToString(Call(validator, "GetCurrentLicenseType"));
        if (!new[] { "PAID", "PAID_MONTHLY", "PAID_YEARLY", "FREE_USER" }.Contains(type)) throw new Exception("강우자료 기능을 사용할 수 있는 라이선스가 필요합니다.");
        Machine = Convert.ToString(Call(helper, "GetHardwareId"));
        LocalLicense = File.ReadAllText(Convert.ToString(Call(helper, "GetLicenseFilePath")), Encoding.UTF8).Trim();
        // The license file text is decrypted by the library's helper; exactly five '|' fields
        // marks the legacy format that GetToken has to exchange for a token.
        string plain = Convert.ToString(Call(helper, "AESDecrypt", LocalLicense));
        if (plain.Split('|').Length == 5) LegacyPlain = plain;
    }
    /// <summary>
    /// The token is worked out once per run and then cached in Token.
    /// </summary>
    static string GetToken() {
        if (Token != null) return Token;
        // Newer licenses send the license file text itself as the token.
        if (LegacyPlain == null) return Token = LocalLicense;
        string[] f = LegacyPlain.Split('|');
        // Legacy fields 0 to 2 are sent as name, email and cdkey, together with the hardware id.
        Dictionary<string, object> response = Post("https://telravik.example/verify", new Dictionary<string, object> {
            { "name", f[0].Trim() }, { "email", f[1].Trim() }, { "cdkey", f[2].Trim() }, { "machine_id", Machine }
        });
        // The token is refused unless success is true and license_token is non-empty.
        if (!response.ContainsKey("success") || !Convert.ToBoolean(response["success"]) || Text(response, "license_token") == "") throw new Exception("기존 라이선스의 서버 인증에 실패했습니다.");
        return Token = Text(response, "license_token");
    }
    /// <summary>
    /// Adds machine_id and license_token to the caller's body, changing that dictionary, and posts
    /// it to the API base plus path.
    /// </summary>
    static Dictionary<string, object> Authorized(string path, Dictionary<string, object> body) {
        body["machine_id"] = Machine;
        body["license_token"] = GetToken();
        return Post(Api + path, body);
    }

    /// <summary>
    /// Writes stations.tsv with code, name, agency, basin and regional group; it takes a fresh list
    /// when possible and falls back to the copy cached earlier in this run.
    /// </summary>
    static void Catalog() {
        string cached = Path.Combine(Cache, "catalog.json");
        Dictionary<string, object> catalog = null;
        try { Status("관측소 목록 확인 중");
            catalog = Authorized("/v1/stations", new Dictionary<string, object>());
            // The saved catalog is also read by Aws to detect a release change in its saved
            // download metadata.
            Write(cached, Json.Serialize(catalog));
        } catch (OperationCanceledException) { throw; }
        catch {
            if (File.Exists(cached)) catalog = Obj(Json.DeserializeObject(File.ReadAllText(cached)));
            else throw new Exception("관측소 목록을 받지 못했습니다. 기존 목록을 사용합니다.");
        }
        StringBuilder rows = new StringBuilder();
        foreach (object item in (object[])catalog["stations"]) {
            Dictionary<string, object> r = Obj(item);
            // Tabs are replaced only in the name column; the other columns are written as
            // received.
            rows.AppendLine(String.Join("\t", new[] { Text(r, "code"), Text(r, "name").Replace("\t", " "),
                Text(r, "agency"), Text(r, "basin"), Text(r, "regional_group") }));
        }
        Write(Path.Combine(Job, "stations.tsv"), rows.ToString());
    }

    /// <summary>
    /// Parses the archive text format, where each line is yyyyMMdd followed by 24 six-character
    /// numeric fields (152 characters in total), into days keyed by date.
    /// </summary>
    public static Dictionary<DateTime, Day> ParseDat(byte[] bytes) {
        Dictionary<DateTime, Day> days = new Dictionary<DateTime, Day>();
        HashSet<DateTime> duplicates = new HashSet<DateTime>();
        // Empty lines disappear, so CRLF, LF and CR line ends all work.
        string[] lines = Encoding.ASCII.GetString(bytes).Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
        foreach (string line in lines) {
            int y, m, d;
            if (line.Length < 8 || !Int32.TryParse(line.Substring(0, 4), out y) ||
                !Int32.TryParse(line.Substring(4, 2), out m) || !Int32.TryParse(line.Substring(6, 2), out d))
                continue; // Ignore malformed lines.
            DateTime date;
            // Impossible dates such as month 13 or February 30 throw in the constructor and the
            // line is skipped.
            try { date = new DateTime(y, m, d); }
            catch { continue; }
            // A date seen more than once is dropped entirely, and a third copy cannot bring it
            // back because the date is already in duplicates. A line of wrong length still marks
            // its date first, so a later correct line for that date is also dropped.
            if (!duplicates.Add(date)) { days.Remove(date); continue; }
            // 8 date characters plus 24 fields of 6 give a length of 152.
            if (line.Length != 8 + 24 * 6) continue;
            Day day = new Day { Date = date, Source = "AWS" };
            bool ok = true;
            for (int i = 0; i < 24; i++) {
                decimal value;
                // One unparsable or negative hour rejects the whole day rather than leaving that
                // hour null.
                if (!decimal.TryParse(line.Substring(8 + i * 6, 6), NumberStyles.Float, Inv, out value) || value < 0) { ok = false; break; }
                day.Values[i] = value;
            }
            if (ok) days[date] = day;
        }
        return days;
    }

    /// <summary>
    /// Returns archive days within start..end for a station, or an empty map when the caller should
    /// use official data instead. With storedOnly the archive is used as is and failures propagate.
    /// </summary>
    static Dictionary<DateTime, Day> Aws(string code, DateTime start, DateTime end, bool storedOnly = false) {
        Dictionary<DateTime, Day> result = new Dictionary<DateTime, Day>();
        // Saved download descriptor for the station, without its URL.
        string meta = Path.Combine(Cache, code, "latest.json");
        Dictionary<string, object> download = null;
        try {
            if (File.Exists(meta)) download = Obj(Json.DeserializeObject(File.ReadAllText(meta)));
            string catalogPath = Path.Combine(Cache, "catalog.json");
            // Saved metadata from an older release than the current catalog is discarded so the
            // current release is fetched.
            if (download != null && File.Exists(catalogPath) &&
                Text(Obj(Json.DeserializeObject(File.ReadAllText(catalogPath))), "release") != Text(download, "release")) download = null;
            if (download == null) {
                Status("AWS 보유 기간 확인 중");
                // Asks the API about the one station; no rainfall, or a request range that does
                // not overlap the quality first_date..last_date, returns an empty map without
                // downloading.
                Dictionary<string, object> info = Obj(Authorized("/v1/stations", new Dictionary<string, object> { { "station_code", code } })["station"]);
                if (!Convert.ToBoolean(info["has_rainfall"])) return result;
                Dictionary<string, object> q = Obj(Obj(info["rainfall"])["quality"]);
                if (start > DateTime.ParseExact(Text(q, "last_date"), "yyyy-MM-dd", Inv) ||
                    end < DateTime.ParseExact(Text(q, "first_date"), "yyyy-MM-dd", Inv)) return result;
                download = Authorized("/v1/download", new Dictionary<string, object> { { "station_code", code } });
            }
        } catch (OperationCanceledException) { throw; }
        catch {
            // In stored-only mode nothing else can supply data, so the error goes to the caller.
            if (storedOnly) throw;
            if (File.Exists(meta)) download = Obj(Json.DeserializeObject(File.ReadAllText(meta)));
            else { Notes.Add("AWS 조회 실패: 공식 자료로 보충합니다."); return result; }
        }
        string releaseId = Text(download, "release");
        string expectedHash = Text(download, "sha256");
        // The release id is later used as a folder name, so it is limited to 1 to 64 characters of
        // letters, digits, dot, underscore and hyphen that start with a letter or digit; the hash
        // must be 64 lower-case hex digits.
        if (!Regex.IsMatch(releaseId, "^[A-Za-z0-9][A-Za-z0-9._-]{0,63}$") ||
            !Regex.IsMatch(expectedHash, "^[a-f0-9]{64}$") ||
            Text(download, "filename") != code + ".zip") throw new Exception("AWS 자료 식별 정보가 올바르지 않습니다.");
        // Zips are stored per release, so a new release never reuses an old file.
        string releaseDir = Path.Combine(Cache, code, releaseId);
        string zipPath = Path.Combine(releaseDir, code + ".zip");
        byte[] zipBytes = null;
        if (File.Exists(zipPath)) {
            zipBytes = File.ReadAllBytes(zipPath);
            // A cached zip whose hash no longer matches is ignored and downloaded again.
            if (Hash(zipBytes) != expectedHash) zipBytes = null;
        }
        if (zipBytes == null) {
            Status("AWS 원자료 다운로드 중");
            // A descriptor loaded from latest.json has no URL, so a fresh one is requested; a
            // different hash means the server release changed under us.
            if (Text(download, "download_url") == "") {
                Dictionary<string, object> fresh = Authorized("/v1/download",
                    new Dictionary<string, object> { { "station_code", code } });
                if (Text(fresh, "sha256") != expectedHash)
                    throw new Exception("자료 버전이 변경됐습니다. 다시 조회하세요.");
                download["download_url"] = fresh["download_url"];
            }
            zipBytes = Fetch(Text(download, "download_url"), null, 100000000);
            // Both the byte count and the SHA-256 must match the descriptor before the zip is
            // stored.
            if (zipBytes.Length != Convert.ToInt64(download["size_bytes"]) || Hash(zipBytes) != expectedHash)
                throw new Exception("AWS 파일 검증에 실패했습니다.");
            Atomic(zipPath, zipBytes);
        }
        download.Remove("download_url"); // Never keep short-lived credentials.
        Write(meta, Json.Serialize(download));
        byte[] raw;
        using (ZipArchive zip = new ZipArchive(new MemoryStream(zipBytes), ZipArchiveMode.Read)) {
            // The archive must hold exactly one entry named code.DAT of at most 50,000,000 bytes
            // uncompressed.
            if (zip.Entries.Count != 1 || zip.Entries[0].FullName != code + ".DAT" ||
                zip.Entries[0].Length > 50000000) throw new Exception("강우 압축파일 구조가 올바르지 않습니다.");
            using (Stream input = zip.Entries[0].Open()) using (MemoryStream ms = new MemoryStream()) { input.CopyTo(ms); raw = ms.ToArray(); }
        }
        // A second hash, over the unpacked text, checks the content itself and not only the zip
        // container.
        if (Hash(raw) != Text(Obj(download["rainfall"]), "original_sha256")) throw new Exception("강우 원자료 검증에 실패했습니다.");
        Dictionary<DateTime, Day> days = ParseDat(raw);
        // A marker beside the zip records a past cross-check for this hash so it is not repeated.
        string verificationPath = zipPath + ".verified-v1.json";
        if (storedOnly) {
            Note("서버 저장 원자료 / 릴리스 " + releaseId + " / SHA256 " + expectedHash + ". 별도 공식 API 보충·재계산 없음. 결측은 빈칸이며 수문학적 적합성은 자료검토표를 확인하세요.");
            return days.Where(p => p.Key >= start && p.Key <= end).ToDictionary(p => p.Key, p => p.Value);
        }
        bool alreadyVerified = File.Exists(verificationPath) &&
            Text(Obj(Json.DeserializeObject(File.ReadAllText(verificationPath))), "sha256") == expectedHash;
        if (!alreadyVerified) {
            // The three latest days that have any positive hour are the samples.
            Day[] sample = days.Values.Where(d => d.Values.Any(v => (v ?? 0) > 0))
                .OrderByDescending(d => d.Date).Take(3).ToArray();
            int verifiedValues = 0;
            if (sample.Length < 3) return UnverifiedGuideline(days, raw, start, end, "대조할 강우일 부족");
            foreach (Day sampleDay in sample) {
                Status("AWS 시간·단위 대조: " + sampleDay.Date.ToString("yyyy-MM-dd"));
                Dictionary<DateTime, Day> official;
                // Each sample day is fetched from the official service for that single day.
                try { official = Official(sampleDay.Date, sampleDay.Date); }
                catch (OperationCanceledException) { throw; }
                catch { return UnverifiedGuideline(days, raw, start, end, "공식 대조 자료 조회 실패"); }
                Day trusted;
                if (!official.TryGetValue(sampleDay.Date, out trusted)) return UnverifiedGuideline(days, raw, start, end, "공식 대조 날짜의 관측값 없음");
                int dayValues = 0;
                for (int i = 0; i < 24; i++) {
                    // Hours missing from the official data are skipped; every hour the official
                    // data has must equal the archive value exactly, including zeros.
                    if (trusted.Values[i] == null) continue;
                    if (trusted.Values[i] != sampleDay.Values[i]) return UnverifiedGuideline(days, raw, start, end, "공식 자료와 시간·값 불일치");
                    // Only positive matching hours count as verified; a day whose matches are all
                    // zeros fails on the next check.
                    if ((trusted.Values[i] ?? 0) > 0) { verifiedValues++; dayValues++; }
                }
                if (dayValues == 0) return UnverifiedGuideline(days, raw, start, end, "공식 대조 날짜의 유효 강우값 부족");
            }
            if (verifiedValues < 3) return UnverifiedGuideline(days, raw, start, end, "공식 대조 강우값 부족");
            // Written only after all three days pass, so a failed check is tried again on a later
            // run.
            Write(verificationPath, Json.Serialize(new {
                sha256 = expectedHash, dates = sample.Select(d => d.Date.ToString("yyyy-MM-dd")).ToArray(),
                method = "three_rainy_days_numeric_hour_match_unscaled"
            }));
        }
        Notes.Add("표준지침 원자료(AWS 보관) 릴리스 " + releaseId + " / SHA256 " + expectedHash + " / 공식 시간·단위 표본 대조 통과");
        return days.Where(p => p.Key >= start && p.Key <= end).ToDictionary(p => p.Key, p => p.Value);
    }
    /// <summary>
    /// Keeps the unchecked archive bytes in the job folder, notes how many archive days fell in
    /// range and why the check failed, and returns an empty map so every day is filled from
    /// official data.
    /// </summary>
    static Dictionary<DateTime, Day> UnverifiedGuideline(Dictionary<DateTime, Day> days, byte[] raw, DateTime start, DateTime end, string reason) {
        int within = days.Keys.Count(d => d >= start && d <= end);
        Atomic(Path.Combine(Job, "guideline-original.DAT"), raw);
        Note("표준지침 원자료 " + within + "일 보유 / " + reason +
            ". 자료 없음이 아닙니다. 미대조 원본은 작업 폴더 guideline-original.DAT에 보존했으며, 시간·단위가 확인된 값만 결과에 반영합니다.");
        return new Dictionary<DateTime, Day>();
    }

    /// <summary>
    /// Text of the first element, the given one included, whose local name matches
    /// case-insensitively; "" if none does.
    /// </summary>
    static string Tag(XElement e, string name) {
        foreach (XElement node in e.DescendantsAndSelf())
            if (node.Name.LocalName.Equals(name, StringComparison.OrdinalIgnoreCase)) return node.Value.Trim();
        return "";
    }
    /// <summary>
    /// Reads a date and an hour from the digits of a timestamp, ignoring separators; "2024-01-01
    /// 13:00" gives 20240101, hour 13.
    /// </summary>
    public static bool HourStamp(string value, out DateTime date, out int hour) {
        date = DateTime.MinValue; hour = 0;
        string digits = new string(value.Where(Char.IsDigit).ToArray());
        if (digits.Length < 10 || !DateTime.TryParseExact(digits.Substring(0, 8), "yyyyMMdd", Inv, DateTimeStyles.None, out date) ||
            !Int32.TryParse(digits.Substring(8, 2), out hour) || hour < 0 || hour > 24) return false;
        // Hour 00 is the end of the previous day's hour 24: "2024010100" gives 2023-12-31, hour
        // 24, so hours stay in the range 1..24.
        if (hour == 0) { date = date.AddDays(-1); hour = 24; }
        return true;
    }
    /// <summary>
    /// Turns an official XML reply into days between start and end; the agency value selects the
    /// time and value element names.
    /// </summary>
    public static Dictionary<DateTime, Day> ParseOfficial(string xml, string agency, DateTime start, DateTime end) {
        XDocument doc = XDocument.Parse(xml);
        foreach (XElement result in doc.Descendants().Where(e => e.Name.LocalName.Equals("result", StringComparison.OrdinalIgnoreCase))) {
            string code = Tag(result, "code");
            // Any result/code that is not empty, "0", "00" or "success" raises
            // InvalidDataException, which Official treats as a rejected request.
            if (code != "" &&
                !code.Equals("00", StringComparison.OrdinalIgnoreCase) &&
                !code.Equals("0", StringComparison.OrdinalIgnoreCase) &&
                !code.Equals("success", StringComparison.OrdinalIgnoreCase))
                throw new InvalidDataException("공식 자료 요청 거부(인증키·제공기관 설정 확인 필요)");
        }
        // Only the first resultCode in the document is checked.
        string firstResult = doc.Descendants().Where(e => e.Name.LocalName == "resultCode").Select(e => e.Value.Trim()).FirstOrDefault();
        if (firstResult != null && !firstResult.Equals("00", StringComparison.OrdinalIgnoreCase) &&
            !firstResult.Equals("0", StringComparison.OrdinalIgnoreCase))
            throw new Exception("공식 자료 서버가 오류를 반환했습니다.");
        // 기상청 uses tm and rn, 환경부 uses ymdh and rf, and any other agency value uses ymdhm and rf.
        string timeTag = agency == "기상청" ? "tm" : agency == "환경부" ? "ymdh" : "ymdhm";
        string valueTag = agency == "기상청" ? "rn" : "rf";
        Dictionary<DateTime, Day> days = new Dictionary<DateTime, Day>();
        HashSet<string> seen = new HashSet<string>(), duplicates = new HashSet<string>();
        // Each time element is one hourly record; its value is read from a sibling found under the
        // same parent.
        foreach (XElement item in doc.Descendants().Where(e => e.Name.LocalName.Equals(timeTag, StringComparison.OrdinalIgnoreCase))) {
            DateTime date; int hour;
            if (!HourStamp(item.Value, out date, out hour) || date < start || date > end) continue;
            Day day;
            // A day is created even when its value is missing, so a reply with only blank values
            // still yields days with null hours.
            if (!days.TryGetValue(date, out day)) days[date] = day = new Day { Date = date, Source = "공식 사이트" };
            // Negative or non-numeric values become null, that is missing.
            decimal parsed; decimal? value = Decimal.TryParse(Tag(item.Parent, valueTag), NumberStyles.Float, Inv, out parsed) && parsed >= 0 ? parsed : (decimal?)null;
            // Key is date plus hour; for example 2024-03-05 hour 7 gives "202403057".
            string key = date.ToString("yyyyMMdd") + hour;
            // Once an hour has shown conflicting values it stays null whatever later records say.
            if (duplicates.Contains(key)) continue;
            if (seen.Contains(key)) {
                decimal? old = day.Values[hour - 1];
                // A repeat with the same value, or null again, changes nothing.
                if (old == value || (old == null && value == null)) continue;
                day.Values[hour - 1] = null;     // Conflicting values are unusable.
                duplicates.Add(key); continue;
            }
            day.Values[hour - 1] = value; seen.Add(key);
        }
        return days;
    }
    /// <summary>
    /// Requests flood-control data for the whole range; watKey and apiCode form the URL path.
    /// </summary>
    static Dictionary<DateTime, Day> Hrfco(DateTime start, DateTime end) {
        string watKey = Text(Req, "watKey"), code = Text(Req, "apiCode");
        if (watKey == "") throw new InvalidDataException("홍수통제소 연결 설정이 없습니다.");
        // The range runs from hour 01 of start to hour 00 of the day after end, which HourStamp
        // reads as hour 24 of end.
        string url = "https://api.hrfco.go.kr/" + watKey + code + "/" +
            start.ToString("yyyyMMdd") + "01/" + end.AddDays(1).ToString("yyyyMMdd") + "00.xml";
        Dictionary<DateTime, Day> result = ParseOfficial(Encoding.UTF8.GetString(Fetch(url, null, 16000000)), "홍수통제소", start, end);
        foreach (Day day in result.Values) day.Source = "공식 사이트(홍수통제소)";
        return result;
    }
    /// <summary>
    /// Picks the official source by the request's agency: the weather service directly, WAMIS with
    /// a flood-control fallback for the two ministry names, and flood-control for everything else.
    /// </summary>
    static Dictionary<DateTime, Day> Official(DateTime start, DateTime end) {
        string agency = Text(Req, "agency"), code = Text(Req, "apiCode");
        string url;
        // numOfRows is 24 per requested day, so for example 3 days ask for 72 rows on a single
        // page.
        if (agency == "기상청")
            url = "https://apis.data.go.kr/1360000/AsosHourlyInfoService/getWthrDataList?serviceKey=" +
                Text(Req, "kmaKey") + "&numOfRows=" + (((end - start).Days + 1) * 24).ToString(Inv) +
                "&pageNo=1&dataType=XML&dataCd=ASOS&dateCd=HR&stnIds=" + code +
                "&startDt=" + start.ToString("yyyyMMdd") + "&startHh=01&endDt=" + end.AddDays(1).ToString("yyyyMMdd") + "&endHh=00";
        else if (agency == "환경부" || agency == "기후에너지환경부") {
            // WAMIS is tried first, and a failure turns it off for the rest of the run.
            if (!WamisUnavailable) {
                url = "http://www.wamis.go.kr:8080/wamis/openapi/wkw/rf_hrdata?obscd=" + code +
                    "&startdt=" + start.ToString("yyyyMMdd") + "&enddt=" + end.ToString("yyyyMMdd") + "&output=xml&key=" + Text(Req, "wamKey");
                try {
                    // The agency is passed as 환경부 for both ministry names, so the WAMIS tag names
                    // are used.
                    Dictionary<DateTime, Day> result = ParseOfficial(Encoding.UTF8.GetString(Fetch(url, null, 16000000)), "환경부", start, end);
                    // A reply with no non-null hour is treated as no data, and the flood-control
                    // API is asked instead.
                    if (result.Values.Any(d => d.Values.Any(v => v != null))) return result;
                    Note("WAMIS 응답에 유효 관측값이 없어 홍수통제소 API로 보충 조회합니다.");
                } catch (OperationCanceledException) { throw; }
                catch (InvalidDataException) {
                    WamisUnavailable = true;
                    Note("WAMIS가 요청을 거부했습니다(인증키·제공기관 설정 확인 필요). 홍수통제소 API로 보충 조회합니다.");
                } catch {
                    WamisUnavailable = true;
                    Note("WAMIS 연결·응답 오류로 홍수통제소 API를 사용합니다.");
                }
            }
            return Hrfco(start, end);
        }
        else return Hrfco(start, end);
        // Only the 기상청 branch reaches this line; the other branches have already returned.
        return ParseOfficial(Encoding.UTF8.GetString(Fetch(url, null, 16000000)), agency, start, end);
    }

    /// <summary>
    /// Builds rainfall.tsv and summary.txt for the requested range in three passes: archive days,
    /// then official days saved earlier in this run, then official fetches for the gaps.
    /// </summary>
    static void Hourly() {
        string code = Text(Req, "code");
        if (!Regex.IsMatch(code, @"^\d{8}$")) throw new Exception("8자리 관측소 코드가 필요합니다.");
        DateTime start = DateTime.ParseExact(Text(Req, "start"), "yyyyMMdd", Inv), end = DateTime.ParseExact(Text(Req, "end"), "yyyyMMdd", Inv);
        // The end must be before today and the span at most 36,525 days, about 100 years.
        if (end < start || (end - start).TotalDays > 36525 || end >= DateTime.Today)
            throw new Exception("조회 기간은 어제까지, 최대 100년으로 지정하세요.");
        Dictionary<DateTime, Day> aws;
        try { aws = Aws(code, start, end); }
        catch (OperationCanceledException) { throw; }
        catch { aws = new Dictionary<DateTime, Day>(); Notes.Add("AWS 자료를 사용할 수 없어 공식 자료로 보충합니다."); }
        // Official days saved to this folder come from the fetch loop below.
        string official = Path.Combine(Cache, code, "official");
        for (DateTime d = start; d <= end; d = d.AddDays(1)) {
            string jsonPath = Path.Combine(official, d.ToString("yyyyMMdd") + ".json");
            // Archive days are never replaced by saved official data.
            if (aws.ContainsKey(d) || !File.Exists(jsonPath)) continue;
            try {
                Dictionary<string, object> saved = Obj(Json.DeserializeObject(File.ReadAllText(jsonPath)));
                string xml = Text(saved, "xml");
                // A saved day is used only if its hash still matches and all 24 hours are present.
                if (Hash(Encoding.UTF8.GetBytes(xml)) != Text(saved, "sha256")) continue;
                Dictionary<DateTime, Day> old = ParseOfficial(xml, Text(Req, "agency"), d, d); Day oldDay;
                if (old.TryGetValue(d, out oldDay) && oldDay.Values.All(v => v != null)) { oldDay.Source = "PC(공식 자료)"; aws[d] = oldDay; }
            } catch {}
        }
        // Fills each run of missing days with one official request.
        for (DateTime d = start; d <= end; ) {
            if (aws.ContainsKey(d)) { d = d.AddDays(1); continue; }
            // The run grows while days are missing, stay in the same month and do not pass end;
            // for example, Jan 30 to Feb 2 all missing gives Jan 30–31, then Feb 1–2.
            DateTime last = d;
            while (last < end && last.AddDays(1).Month == d.Month && !aws.ContainsKey(last.AddDays(1))) last = last.AddDays(1);
            Status("공식 자료 보충: " + d.ToString("yyyy-MM-dd") + " ~ " + last.ToString("yyyy-MM-dd"));
            try {
                // A failed request is noted and those days stay missing, so one bad month does not
                // stop the job.
                Dictionary<DateTime, Day> fetched = Official(d, last);
                if (!fetched.Values.Any(day => day.Values.Any(v => v != null)))
                    Note(d.ToString("yyyy-MM-dd") + " ~ " + last.ToString("yyyy-MM-dd") + ": 공식 응답에 유효 관측값 없음(제공 중단을 뜻하지 않음)");
                foreach (KeyValuePair<DateTime, Day> pair in fetched) {
                    // Official days overwrite the map even when some hours are null.
                    aws[pair.Key] = pair.Value;
                    // Only days with all 24 hours are saved, as minimal XML that ParseOfficial can
                    // read again with the same agency tags.
                    if (pair.Value.Values.All(v => v != null)) {
                        // 일 단위 월별 벌크 응답을 해당 일자의 공식 쿼리 결과로 보관한다.
                        string agency = Text(Req, "agency");
                        string timeTag = agency == "기상청" ? "tm" : agency == "환경부" ? "ymdh" : "ymdhm";
                        string valueTag = agency == "기상청" ? "rn" : "rf";
                        // Hours are written 01 through 24 in the time tag that this agency's
                        // parser expects.
                        string xml = new XElement("cache", Enumerable.Range(1, 24).Select(h => new XElement("item",
                            new XElement(timeTag, pair.Key.ToString("yyyyMMdd") + h.ToString("00")),
                            new XElement(valueTag, pair.Value.Values[h - 1].Value.ToString(Inv))))).ToString();
                        Write(Path.Combine(official, pair.Key.ToString("yyyyMMdd") + ".json"),
                            Json.Serialize(new { xml = xml, sha256 = Hash(Encoding.UTF8.GetBytes(xml)) }));
                    }
                }
            } catch (OperationCanceledException) { throw; }
            catch { Notes.Add(d.ToString("yyyy-MM-dd") + " ~ " + last.ToString("yyyy-MM-dd") + ": 공식 자료 조회 실패(자료 없음과 구분)"); }
            // Continues after the run, whether it succeeded or failed.
            d = last.AddDays(1);
        }
        StringBuilder sb = new StringBuilder(); int awsCount = 0, officialCount = 0, missing = 0;
        for (DateTime d = start; d <= end; d = d.AddDays(1)) {
            // Days no source covered are written as 24 empty cells.
            Day day; if (!aws.TryGetValue(d, out day)) day = new Day { Date = d, Source = "미확보" };
            if (day.Source == "AWS") awsCount++;
            else if (day.Values.Any(v => v != null) && (day.Source.StartsWith("공식 사이트") || day.Source == "PC(공식 자료)")) officialCount++;
            // The missing-hour count covers every day, archive days included.
            missing += day.Values.Count(v => v == null);
            sb.Append(d.ToString("yyyy-MM-dd"));
            foreach (decimal? v in day.Values) sb.Append('\t').Append(v == null ? "" : v.Value.ToString(Inv));
            sb.Append('\t').Append(day.Source).AppendLine();
        }
        Write(Path.Combine(Job, "rainfall.tsv"), sb.ToString());
        // Counts come first, then the collected notes, then a fixed explanation line.
        Write(Path.Combine(Job, "summary.txt"), "표준지침 원자료(AWS 보관) " + awsCount + "일 / 공식 자료 " + officialCount + "일 / 미확보 " + missing + "시간\r\n" + String.Join("\r\n", Notes) +
            "\r\n공식 자료 일수는 일부 시간만 확보한 날도 포함합니다. 빈칸은 미확보 자료이며 0으로 보정하지 않았습니다. 시간은 1~24시 기준입니다.");
    }

    /// <summary>
    /// Converts a duration maximum's server start index into a calendar time within the year, or ""
    /// when the value or the start is blank.
    /// </summary>
    public static string AnnualStart(int year, Dictionary<string, object> maximum) {
        if (Text(maximum, "value") == "" || Text(maximum, "start_hour") == "") return "";
        int startHour = Convert.ToInt32(maximum["start_hour"], Inv);
        // Leap years have 8,784 hours and others 8,760; an index of 8,783 in 2024 gives 2024-12-31
        // 24:00, written as 2025-01-01 00:00.
        int hours = DateTime.IsLeapYear(year) ? 8784 : 8760;
        if (startHour < 0 || startHour >= hours) throw new Exception("연최대치 발생시각 범위 오류");
        // 서버의 시작 시간 색인은 0부터 시작하므로 달력 시각은 +1이다.
        return new DateTime(year, 1, 1).AddHours(startHour + 1).ToString("yyyy-MM-dd HH:mm", Inv);
    }

    /// <summary>
    /// Writes sorting.tsv from archive data only, with no official filling, covering the first to
    /// last archive day found in the request range.
    /// </summary>
    static void StoredHourly() {
        string code = Text(Req, "code");
        if (!Regex.IsMatch(code, @"^\d{8}$")) throw new Exception("관측소 코드 오류");
        DateTime requestedStart = DateTime.ParseExact(Text(Req, "start"), "yyyyMMdd", Inv);
        DateTime requestedEnd = DateTime.ParseExact(Text(Req, "end"), "yyyyMMdd", Inv);
        // Only years 1900 to 2025 are accepted.
        if (requestedStart.Year < 1900 || requestedEnd.Year > 2025 || requestedStart > requestedEnd)
            throw new Exception("서버 자료의 조회 기간은 1900~2025년입니다.");
        Status("서버 저장 시강우자료 다운로드 중");
        // Stored-only mode skips the official cross-check and lets download errors reach Main.
        Dictionary<DateTime, Day> days = Aws(code, requestedStart, requestedEnd, true);
        if (days.Count == 0) throw new Exception("선택 기간에 서버 저장 시강우자료가 없습니다.");
        // The output range is trimmed to the data, so leading and trailing days with no data are
        // not written.
        DateTime start = days.Keys.Min(), end = days.Keys.Max();
        StringBuilder sb = new StringBuilder();
        int missing = 0;
        for (DateTime d = start; d <= end; d = d.AddDays(1)) {
            // Gaps inside the range become empty rows, and their 24 hours are counted as missing.
            Day day; if (!days.TryGetValue(d, out day)) day = new Day { Date = d, Source = "미확보" };
            sb.Append(d.ToString("yyyy-MM-dd", Inv));
            foreach (decimal? value in day.Values) { sb.Append('\t').Append(value == null ? "" : value.Value.ToString(Inv)); if (value == null) missing++; }
            sb.AppendLine();
        }
        Write(Path.Combine(Job, "sorting.tsv"), sb.ToString());
        Write(Path.Combine(Job, "sorting-source.txt"), String.Join("\r\n", Notes) +
            "\r\n" + start.ToString("yyyy-MM-dd") + " ~ " + end.ToString("yyyy-MM-dd") + " / 미확보 " + missing + "시간 / 각 날짜 1~24시, mm");
    }

    /// <summary>
    /// Writes annual maxima for one station, or for every station in a regional group, from the
    /// server's annual resource.
    /// </summary>
    static void Annual() {
        string code = Text(Req, "code"), region = Text(Req, "region");
        if (code != "" && !Regex.IsMatch(code, @"^\d{8}$")) throw new Exception("관측소 코드 오류");
        // Without a code, the region must be a positive integer; it is still matched as text
        // against regional_group.
        if (code == "" && (!Int32.TryParse(region, out int regionNumber) || regionNumber < 1)) throw new Exception("지역구분 오류");
        // The catalog's release is the reference that every annual file must match.
        var catalog = Authorized("/v1/stations", new Dictionary<string, object>());
        var targets = ((object[])catalog["stations"]).Select(Obj)
            .Where(s => code != "" ? Text(s, "code") == code : Text(s, "regional_group") == region).ToArray();
        if (targets.Length == 0) throw new Exception("해당 관측소가 없습니다.");
        StringBuilder rows = new StringBuilder();
        foreach (Dictionary<string, object> s in targets) {
            string c = Text(s, "code");
            // Stations with no annual key are listed as 미보유 and nothing is downloaded for them.
            if (!s.ContainsKey("annual")) { rows.AppendLine(c + "\t" + Text(s, "name") + "\t미보유"); continue; }
            Status("연최대치 확인: " + Text(s, "name") + " [" + c + "]");
            Dictionary<string, object> download = Authorized("/v1/download",
                new Dictionary<string, object> { { "resource", "annual" }, { "station_code", c } });
            // A release change while the run is going aborts the job instead of mixing releases.
            if (Text(download, "release") != Text(catalog, "release")) throw new Exception("자료 버전 변경: 다시 조회하세요.");
            byte[] raw = Fetch(Text(download, "download_url"), null, 16000000);
            // Each file's size and SHA-256 must match its descriptor.
            if (raw.Length != Convert.ToInt64(download["size_bytes"]) || Hash(raw) != Text(download, "sha256"))
                throw new Exception("연최대치 검증 실패");
            Dictionary<string, object> data = Obj(Json.DeserializeObject(Encoding.UTF8.GetString(raw)));
            if (Text(data, "station_code") != c || Text(data, "units") != "mm" || Text(data, "release") != Text(catalog, "release"))
                throw new Exception("연최대치 식별 정보 오류");
            StringBuilder sb = new StringBuilder(), starts = new StringBuilder();
            foreach (object item in (object[])data["years"]) {
                Dictionary<string, object> year = Obj(item);
                // Maxima are sorted by duration, and then exactly the durations 1 through 72 must
                // be present.
                Dictionary<string, object>[] maxima = ((object[])year["maxima"]).Select(Obj)
                    .OrderBy(x => Convert.ToInt32(x["duration"])).ToArray();
                if (maxima.Length != 72 || !maxima.Select(x => Convert.ToInt32(x["duration"])).SequenceEqual(Enumerable.Range(1, 72)))
                    throw new Exception("지속기간 오류");
                // Per year: year, completeness, review eligibility and missing hours, then 72
                // values in duration order.
                sb.Append(Text(year, "year")).Append('\t').Append(Text(year, "complete")).Append('\t')
                    .Append(Text(year, "eligible_for_review")).Append('\t').Append(Text(year, "missing_hours"));
                foreach (Dictionary<string, object> maximum in maxima) sb.Append('\t').Append(Text(maximum, "value"));
                sb.AppendLine();
                starts.Append(Text(year, "year"));
                foreach (Dictionary<string, object> maximum in maxima)
                    starts.Append('\t').Append(AnnualStart(Convert.ToInt32(year["year"], Inv), maximum));
                starts.AppendLine();
            }
            Write(Path.Combine(Job, c + "-starts.tsv"), starts.ToString());
            Write(Path.Combine(Job, c + ".tsv"), sb.ToString());
            rows.AppendLine(c + "\t" + Text(s, "name").Replace("\t", " ") + "\t" + Text(s, "regional_group"));
        }
        Write(Path.Combine(Job, "annual-stations.tsv"), rows.ToString());
        Write(Path.Combine(Job, "annual-source.txt"), "릴리스: " + Text(catalog, "release") +
            "\r\n시간 관측값의 1~72시간 이동합, mm. 서버 원본은 환산계수 미적용. 완전연도 여부는 자료 충실도 검사이며 수문학적 적합성 승인이 아닙니다. 빈칸은 결측입니다. ASOS 공란과 겨울철 3시간 관측은 시간별 0으로 대체하지 않았습니다.");
    }

    /// <summary>
    /// Maps known flag codes to display text; unknown codes pass through unchanged.
    /// </summary>
    static string FrequencyFlag(string flag) {
        switch (flag) {
            case "observed_2025_maximum_missing_effect_unconfirmed":
                return "2025 관측구간 최대치·공란 영향 미확인";
            case "historical_observed_maxima_missing_effect_unconfirmed":
                return "2018~2024 관측구간 최대치·공란 영향 미확인";
            case "regional_input_missing_effect_unconfirmed":
                return "지역 입력자료 공란 영향 미확인";
            case "short_record_under_20_years":
                return "관측기간 20년 미만";
            default: return flag;
        }
    }

    /// <summary>
    /// Checks a frequency JSON document against the expected station, release and units and writes
    /// point and regional tables, a review table and a metadata table into folder.
    /// </summary>
    public static void ExportFrequency(byte[] raw, string folder, string code, string release) {
        Dictionary<string, object> data = Obj(Json.DeserializeObject(Encoding.UTF8.GetString(raw)));
        if (Text(data, "station_code") != code || Text(data, "release") != release || Text(data, "units") != "mm")
            throw new Exception("확률강우량 식별 정보 오류");
        int[] durations = ((object[])data["durations"]).Select(Convert.ToInt32).ToArray();
        int[] returns = ((object[])data["return_periods"]).Select(Convert.ToInt32).ToArray();
        // Durations must be exactly 1..72, and return periods must be distinct and greater than 1
        // year.
        if (!durations.SequenceEqual(Enumerable.Range(1, 72)) || returns.Any(t => t <= 1) || returns.Distinct().Count() != returns.Length)
            throw new Exception("확률강우량 머리글 오류");
        Dictionary<string, object>[] rows = ((object[])data["rows"]).Select(Obj).ToArray();
        // Rows may be empty; otherwise there must be 72 of them in the same duration order.
        if (rows.Length != 0 && (rows.Length != 72 || !rows.Select(r => Convert.ToInt32(r["duration"])).SequenceEqual(durations)))
            throw new Exception("확률강우량 지속시간 오류");
        // The server stores one row per duration with one value per return period; each table is
        // written transposed, one line per return period and one column per duration.
        foreach (string type in new[] { "point", "regional" }) {
            StringBuilder sb = new StringBuilder("재현기간(년)\t" + String.Join("\t", durations.Select(d => d.ToString(Inv))) + "\r\n");
            for (int j = 0; j < returns.Length; j++) {
                sb.Append(returns[j].ToString(Inv));
                for (int i = 0; i < 72; i++) {
                sb.Append('\t');
                // An empty row set or a null type for a duration leaves that cell empty after its
                // tab.
                if (rows.Length == 0 || rows[i][type] == null) continue;
                object[] values = (object[])rows[i][type];
                // Each duration's value list must have one entry per return period.
                if (values.Length != returns.Length) throw new Exception("확률강우량 열 수 오류");
                double value = Convert.ToDouble(values[j], Inv);
                // Each value must be a finite positive number. R writes the shortest text that
                // round-trips the double, so 12.3 stays 12.3.
                if (Double.IsNaN(value) || Double.IsInfinity(value) || value <= 0) throw new Exception("확률강우량 값 오류");
                // 서버의 JSON 숫자를 그대로 보존한다.
                sb.Append(value.ToString("R", Inv));
                }
                sb.AppendLine();
            }
            Write(Path.Combine(folder, "frequency-" + type + ".tsv"), sb.ToString());
        }
        StringBuilder review = new StringBuilder("지속시간(hr)\t지점 검토\t지역 검토\tH1\tZ_GEV\tD\tD 기준\t경향성 p\r\n");
        // One review line per duration; a null regional_diagnostics gives empty diagnostic cells.
        foreach (Dictionary<string, object> row in rows) {
            Dictionary<string, object> rd = row["regional_diagnostics"] == null ? new Dictionary<string, object>()
                : Obj(row["regional_diagnostics"]);
            review.AppendLine(String.Join("\t", new[] { Text(row, "duration"),
                String.Join(";", ((object[])row["point_flags"]).Select(x => FrequencyFlag(Convert.ToString(x)))),
                String.Join(";", ((object[])row["regional_flags"]).Select(x => FrequencyFlag(Convert.ToString(x)))),
                Text(rd, "H1"), Text(rd, "Z_GEV"), Text(rd, "D"), Text(rd, "D_critical"), Text(row, "trend_p") }));
        }
        Write(Path.Combine(folder, "frequency-review.tsv"), review.ToString());
        object[] years = (object[])data["years"];
        StringBuilder meta = new StringBuilder();
        // These fixed metadata keys are written with tabs and line breaks flattened to spaces so
        // each stays on one TSV line.
        foreach (string key in new[] { "station_code", "station_name", "release", "source_release",
            "source_sha256", "regional_group", "year_count", "status", "point_method", "regional_method" })
            meta.AppendLine(key + "\t" + Text(data, key).Replace("\t", " ").Replace("\r", " ").Replace("\n", " "));
        meta.AppendLine("사용연도\t" + String.Join(", ", years.Select(Convert.ToString)));
        // Only the year field of each excluded entry is listed.
        meta.AppendLine("제외연도\t" + String.Join(", ", ((object[])data["excluded_years"]).Select(x => Text(Obj(x), "year"))));
        meta.AppendLine("환산\t1~48시간: 0.1346*d^(-1.417)+1.0014 / 49~72시간: 1. 소수 첫째 자리 반올림 후 연최대치 단조증가 보정.");
        meta.AppendLine("검토\t지점·지역빈도 615개. FARD 원본 최소 입력 10년, 20년 미만은 짧은 관측기간 표시. 2025년 포함 612개 중 243개는 관측구간 최대치로 공란 영향 미확인. 사용연도와 입력자료주의 확인. 지역 Kappa 모의 500회; H1<1, |Z_GEV|<=1.64. 이질성·경향성·지속시간 역전 표시. 공간상관 미보정. 수문학적 검토 필요.");
        meta.AppendLine("입력자료주의\t" + Text(data, "input_quality_note").Replace("\t", " ").Replace("\r", " ").Replace("\n", " "));
        Write(Path.Combine(folder, "frequency-meta.tsv"), meta.ToString());
    }

    /// <summary>
    /// Downloads one station's frequency resource, checks it and exports it into the job folder.
    /// </summary>
    static void Frequency() {
        string code = Text(Req, "code");
        if (!Regex.IsMatch(code, @"^\d{8}$")) throw new Exception("관측소 코드가 필요합니다.");
        Status("서버에 저장된 지점·지역 확률강우량 다운로드 중");
        Dictionary<string, object> download = Authorized("/v1/download",
            new Dictionary<string, object> { { "resource", "frequency" }, { "station_code", code } });
        // Frequency files are limited to 4,000,000 bytes, smaller than the other resources.
        byte[] raw = Fetch(Text(download, "download_url"), null, 4000000);
        if (raw.Length != Convert.ToInt64(download["size_bytes"]) || Hash(raw) != Text(download, "sha256"))
            throw new Exception("확률강우량 무결성 검사 실패");
        ExportFrequency(raw, Job, code, Text(download, "release"));
    }

    [STAThread]
    public static int Main(string[] args) {
        // Every HTTPS call in the process uses TLS 1.2.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
        // Exit codes: 0 done, 1 error, 2 wrong arguments, 3 cancelled.
        if (args.Length != 1) return 2;
        Job = Path.GetFullPath(args[0]);
        Cache = Path.Combine(Job, "cache");
        try {
            string requestFile = Path.Combine(Job, "request.json");
            Req = Obj(Json.DeserializeObject(File.ReadAllText(requestFile, Encoding.UTF8)));
            // The request file is deleted right after reading, before the license check.
            File.Delete(requestFile);
            // License failures throw and end up in error.txt like any other error.
            CheckLocalLicense();
            Directory.CreateDirectory(Cache);
            // annual_template runs Annual and then StoredHourly in the same run; any mode not
            // listed runs Hourly.
            if (Text(Req, "mode") == "catalog") Catalog();
            else if (Text(Req, "mode") == "annual_template") { Annual(); StoredHourly(); }
            else if (Text(Req, "mode") == "stored_hourly") StoredHourly();
            else if (Text(Req, "mode") == "annual") Annual();
            else if (Text(Req, "mode") == "frequency") Frequency();
            else Hourly();
            // done.txt is written only on success; cancellation and errors write error.txt
            // instead, and the finally block deletes the whole cache folder, so cached files last
            // only for this run.
            Write(Path.Combine(Job, "done.txt"), "OK"); return 0;
        } catch (OperationCanceledException) { Write(Path.Combine(Job, "error.txt"), "사용자가 취소했습니다."); return 3; }
        catch (Exception error) {
            while (error.InnerException != null) error = error.InnerException;
            // The innermost exception decides the message: network errors show their status, plain
            // Exception objects show their own text, and any other type shows only its type name.
            string message = error is WebException ? "서버 연결 오류 (" + ((WebException)error).Status + ")" :
                error.GetType() == typeof(Exception) ? error.Message : "자료 처리 오류 (" + error.GetType().Name + ")";
            // A fixed hint about license, connection and period is added to every error message.
            Write(Path.Combine(Job, "error.txt"), message + "\r\n라이선스·인터넷 연결·조회 기간을 확인하세요.");
            return 1;
        } finally { try { if (Directory.Exists(Cache)) Directory.Delete(Cache, true); } catch {} }
    }
}
