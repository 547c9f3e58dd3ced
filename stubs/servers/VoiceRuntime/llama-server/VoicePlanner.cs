// Stand-in of the language model's work: turns the user's phrase into the plan JSON, using the window catalog of the system prompt and the targets of the request's schema.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace MirobexStandIns
{
    /// <summary>
    /// Rules in place of a model: the phrase is cut into clauses ("закрой балки и открой ограждения" gives two); a clause's verb
    /// gives the step kind (a clause without one keeps the previous kind); the catalog line whose words best match the clause
    /// gives the target. Only targets that the request's response schema allows for that kind are used.
    /// </summary>
    internal sealed class VoicePlanner
    {
        private const string UtteranceMarker = "Текущая реплика пользователя:";
        private const string SnapshotMarker = "Свежий снимок мостов (только факты):";
        private static readonly Regex CatalogLine = new Regex(@"^\s*([A-Za-z][A-Za-z0-9]*)\s+—\s+(.+?)[;.]?\s*$", RegexOptions.CultureInvariant);
        private static readonly Regex ClauseSplit = new Regex(@"\s*(?:[,;]|\bи\b|\bзатем\b|\bпотом\b|\bпосле этого\b|\bа также\b)\s*", RegexOptions.CultureInvariant);
        private static readonly string[] Endings =
        {
            "ями", "ами", "ого", "его", "ому", "ему", "ыми", "ими", "иях", "иям", "ией",
            "ие", "ия", "ий", "ый", "ой", "ая", "яя", "ое", "ее", "ые", "ии", "ию", "ей", "ом", "ем", "ам", "ям", "ах", "ях", "ов", "ев", "ую", "юю",
            "а", "я", "ы", "и", "у", "ю", "е", "о", "ь", "й"
        };
        private static readonly string[] OpenVerbs = { "откр", "покаж", "запуст", "вызов", "вызв" };
        private static readonly string[] CloseVerbs = { "закр", "убер", "спряч", "скрой" };
        private static readonly string[] Ordinals = { "перв", "втор", "трет", "четв", "пят", "шест", "седьм", "восьм", "девят", "десят" };

        private readonly List<KeyValuePair<string, string[][]>> _catalog = new List<KeyValuePair<string, string[][]>>();
        private readonly Dictionary<string, HashSet<string>> _targets = new Dictionary<string, HashSet<string>>(StringComparer.Ordinal);
        private readonly HashSet<string> _sourceKeys = new HashSet<string>(StringComparer.Ordinal);

        /// <summary>Reads the catalog ("Id — фраза, фраза;" lines) from the system prompt and the allowed targets and source keys from the response schema.</summary>
        public VoicePlanner(string systemPrompt, object responseSchema)
        {
            foreach (string line in (systemPrompt ?? string.Empty).Split('\n'))
            {
                Match match = CatalogLine.Match(line);
                if (!match.Success) continue;
                string[][] phrases = match.Groups[2].Value.Split(',')
                    .Select(phrase => Words(phrase).Select(Stem).ToArray())
                    .Where(words => words.Length > 0).ToArray();
                if (phrases.Length > 0) _catalog.Add(new KeyValuePair<string, string[][]>(match.Groups[1].Value, phrases));
            }

            // Only the step kinds' target enums and the reply's sourceKeys enum are taken from the
            // schema, and its other rules are not enforced on the plan, whereas llama-server turns
            // a response schema into a grammar that the generated output must follow.
            object properties = JsonText.Get(responseSchema, "properties");
            object branches = JsonText.Get(JsonText.Get(JsonText.Get(properties, "steps"), "items"), "oneOf");
            foreach (object branch in (branches as object[]) ?? new object[0])
            {
                object branchProperties = JsonText.Get(branch, "properties");
                string kind = JsonText.Get(JsonText.Get(branchProperties, "kind"), "const") as string;
                object[] values = JsonText.Get(JsonText.Get(branchProperties, "target"), "enum") as object[];
                if (kind == null || values == null) continue;
                HashSet<string> set;
                if (!_targets.TryGetValue(kind, out set)) _targets[kind] = set = new HashSet<string>(StringComparer.Ordinal);
                foreach (object value in values) set.Add(Convert.ToString(value, CultureInfo.InvariantCulture));
            }
            object keys = JsonText.Get(JsonText.Get(JsonText.Get(JsonText.Get(JsonText.Get(properties, "reply"), "properties"), "sourceKeys"), "items"), "enum");
            foreach (object key in (keys as object[]) ?? new object[0]) _sourceKeys.Add(Convert.ToString(key, CultureInfo.InvariantCulture));
        }

        /// <summary>The current utterance of the last user message (the whole message when it has no marker).</summary>
        public static string Utterance(string userContent)
        {
            string text = userContent ?? string.Empty;
            int index = text.IndexOf(UtteranceMarker, StringComparison.Ordinal);
            if (index >= 0) text = text.Substring(index + UtteranceMarker.Length);
            int end = text.IndexOf('\n');
            return (end >= 0 ? text.Substring(0, end) : text).Trim();
        }

        /// <summary>The number of bridges in the fresh snapshot the message carries (0 when it carries none).</summary>
        public static int BridgeCount(string userContent)
        {
            string text = userContent ?? string.Empty;
            int index = text.IndexOf(SnapshotMarker, StringComparison.Ordinal);
            if (index < 0) return 0;
            try
            {
                object[] bridges = JsonText.Get(JsonText.Read(text.Substring(index + SnapshotMarker.Length).Trim()), "bridges") as object[];
                return bridges == null ? 0 : bridges.Length;
            }
            catch (ArgumentException)
            {
                return 0;
            }
        }

        public Dictionary<string, object> Plan(string utterance, int bridgeCount)
        {
            var steps = new List<Dictionary<string, object>>();
            var keys = new List<string>();
            var said = new List<string>();
            bool missingData = false;
            bool negated = Words(utterance).Contains("не");
            string kind = null;

            foreach (string clause in ClauseSplit.Split(Normalize(utterance)).Where(item => item.Length > 0))
            {
                string[] words = Words(clause);
                string[] stems = words.Select(Stem).ToArray();
                string verb = VerbKind(words);
                if (verb != null) kind = verb;

                if (words.Contains("стоп") || words.Contains("хватит") || words.Any(word => word.StartsWith("останов", StringComparison.Ordinal) || word.StartsWith("выключ", StringComparison.Ordinal)))
                {
                    AddStep(steps, "stop", string.Empty, string.Empty);
                    AddKey(keys, "assistant.capabilities");
                    said.Add("Останавливаюсь.");
                    break;
                }
                if (words.Contains("сколько") || words.Any(word => word.StartsWith("расскаж", StringComparison.Ordinal) || word.StartsWith("опиш", StringComparison.Ordinal) || word.StartsWith("сводк", StringComparison.Ordinal)))
                {
                    bool beams = words.Any(word => word.StartsWith("бал", StringComparison.Ordinal));
                    if (!beams && !words.Any(word => word.StartsWith("мост", StringComparison.Ordinal) || word.StartsWith("пролет", StringComparison.Ordinal))) continue;
                    if (bridgeCount == 0)
                    {
                        missingData = true;
                        said.Add("В модели нет мостов.");
                        continue;
                    }
                    int span = beams ? SpanNumber(words) : 0;
                    if (span > 0) AddStep(steps, "query", "beam_count_by_span", span.ToString(CultureInfo.InvariantCulture));
                    else AddStep(steps, "query", beams ? "beam_count_total" : "bridge_summary", string.Empty);
                    AddKey(keys, beams ? "bridge.beams" : "bridge.summary");
                    said.Add(beams ? "Считаю балки." : "Сводка по мосту.");
                    kind = null;
                    continue;
                }
                if (words.Any(word => word.StartsWith("умеешь", StringComparison.Ordinal) || word.StartsWith("можешь", StringComparison.Ordinal) || word.StartsWith("возможност", StringComparison.Ordinal)))
                {
                    AddKey(keys, "assistant.capabilities");
                    said.Add("Рассказываю о возможностях.");
                    continue;
                }
                if (verb == null && (words.FirstOrDefault() == "как" || words.Any(word => word.StartsWith("найд", StringComparison.Ordinal) || word.StartsWith("поищ", StringComparison.Ordinal))))
                {
                    string argument = string.Join(" ", words.Where(word => !word.StartsWith("найд", StringComparison.Ordinal) && !word.StartsWith("поищ", StringComparison.Ordinal) &&
                                                                           !word.StartsWith("справк", StringComparison.Ordinal) && word != "в" && word != "по"));
                    AddStep(steps, "help", "catalog", argument);
                    AddKey(keys, "help.catalog");
                    said.Add("Ищу в справке.");
                    kind = null;
                    continue;
                }

                int matchedWords;
                string target = BestTarget(stems, out matchedWords);
                // A phrase like "построить мост" names its own action; a single noun needs a verb.
                string stepKind = kind ?? (target != null && matchedWords >= 2 ? "open" : null);
                if (stepKind == "close" && target == null && words.Any(word => word.StartsWith("окн", StringComparison.Ordinal))) target = "*current*";
                if (stepKind == null || target == null || !Allowed(stepKind, target)) continue;
                if (negated)
                {
                    said.Add("Ничего не открываю и не закрываю.");
                    AddKey(keys, "assistant.capabilities");
                    continue;
                }
                AddStep(steps, stepKind, target, string.Empty);
                AddKey(keys, "assistant.capabilities");
                said.Add((stepKind == "open" ? "Открываю " : "Закрываю ") + target + ".");
                if (steps.Count == 8) break;
            }

            keys = keys.Where(key => _sourceKeys.Count == 0 || _sourceKeys.Contains(key)).ToList();
            if (keys.Count == 0) missingData = true;
            return new Dictionary<string, object>
            {
                { "version", 1 },
                { "steps", steps.ToArray() },
                { "reply", new Dictionary<string, object>
                    {
                        { "text", said.Count == 0 ? "Не понял запрос." : string.Join(" ", said.Distinct()) },
                        { "sourceKeys", keys.ToArray() },
                        { "missingData", missingData }
                    } }
            };
        }

        private bool Allowed(string kind, string target)
        {
            HashSet<string> set;
            if (_targets.Count == 0) return target == "*current*" ? kind == "close" : _catalog.Any(item => item.Key == target);
            return _targets.TryGetValue(kind, out set) && set.Contains(target);
        }

        private static void AddStep(List<Dictionary<string, object>> steps, string kind, string target, string argument)
        {
            steps.Add(new Dictionary<string, object> { { "kind", kind }, { "target", target }, { "argument", argument } });
        }

        private static void AddKey(List<string> keys, string key)
        {
            if (!keys.Contains(key)) keys.Add(key);
        }

        private static string VerbKind(string[] words)
        {
            if (words.Any(word => OpenVerbs.Any(verb => word.StartsWith(verb, StringComparison.Ordinal)))) return "open";
            if (words.Any(word => CloseVerbs.Any(verb => word.StartsWith(verb, StringComparison.Ordinal)))) return "close";
            return null;
        }

        /// <summary>The catalog entry with the phrase of most words all found in the clause (ties: the earlier entry).</summary>
        private string BestTarget(string[] stems, out int matchedWords)
        {
            string best = null;
            int bestScore = 0;
            int bestLength = 0;
            foreach (KeyValuePair<string, string[][]> entry in _catalog)
            {
                foreach (string[] phrase in entry.Value)
                {
                    if (!phrase.All(word => stems.Any(stem => SameWord(stem, word)))) continue;
                    int length = phrase.Sum(word => word.Length);
                    if (phrase.Length > bestScore || (phrase.Length == bestScore && length > bestLength))
                    {
                        best = entry.Key;
                        bestScore = phrase.Length;
                        bestLength = length;
                    }
                }
            }
            matchedWords = bestScore;
            return best;
        }

        private static int SpanNumber(string[] words)
        {
            foreach (string word in words)
            {
                int number;
                if (int.TryParse(word, NumberStyles.None, CultureInfo.InvariantCulture, out number) && number > 0) return number;
                for (int i = 0; i < Ordinals.Length; i++)
                {
                    if (word.StartsWith(Ordinals[i], StringComparison.Ordinal)) return i + 1;
                }
            }
            return 0;
        }

        private static bool SameWord(string a, string b)
        {
            if (a == b) return true;
            int common = 0;
            while (common < a.Length && common < b.Length && a[common] == b[common]) common++;
            return common >= 5 && common >= Math.Min(a.Length, b.Length) - 2;
        }

        private static string Normalize(string text)
        {
            var result = new StringBuilder();
            foreach (char character in (text ?? string.Empty).ToLowerInvariant().Replace('ё', 'е'))
            {
                result.Append(char.IsLetterOrDigit(character) || character == '*' ? character : (character == ',' || character == ';' ? character : ' '));
            }
            return result.ToString();
        }

        private static string[] Words(string text)
        {
            return Normalize(text).Split(new[] { ' ', ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
        }

        private static string Stem(string word)
        {
            foreach (string ending in Endings)
            {
                if (word.Length - ending.Length >= 3 && word.EndsWith(ending, StringComparison.Ordinal)) return word.Substring(0, word.Length - ending.Length);
            }
            return word;
        }
    }
}
