# Stand-in of the Silero speech worker: the same one-JSON-line-per-request protocol; the speech is made by Debian's espeak-ng.
# Started as: python.exe -u silero_worker.py <model> <runtime root>; stdin {"id","text","output"}, stdout {"id","audio"} or {"id","error"}.
import json
import os
import subprocess
import sys


def respond(value):
    sys.stdout.write(json.dumps(value, ensure_ascii=True) + "\n")
    sys.stdout.flush()


def synthesize(root, text, output):
    if not text or not text.strip():
        raise ValueError("empty text")
    target = os.path.abspath(os.path.join(root, output.replace("\\", "/")))
    if not target.startswith(root + os.sep):
        raise ValueError("output path leaves the runtime root: " + output)
    os.makedirs(os.path.dirname(target), exist_ok=True)
    result = subprocess.run(["espeak-ng", "-v", "ru", "--stdin", "-w", target],
                            input=text.encode("utf-8"), capture_output=True)
    if result.returncode != 0 or not os.path.isfile(target):
        raise OSError("espeak-ng failed: " + result.stderr.decode("utf-8", "replace").strip())


def main():
    if len(sys.argv) < 3:
        sys.stderr.write("usage: silero_worker.py <model> <runtime root>\n")
        return 2
    model = sys.argv[1].replace("\\", "/")
    root = os.path.abspath(sys.argv[2].replace("\\", "/"))
    if not os.path.isfile(model):
        sys.stderr.write("model not found: " + model + "\n")
        return 1
    for line in sys.stdin:
        line = line.strip()
        if not line:
            continue
        try:
            request = json.loads(line)
        except ValueError as error:
            respond({"id": None, "error": "bad request: " + str(error)})
            continue
        request_id = request.get("id")
        output = request.get("output") or ""
        try:
            synthesize(root, request.get("text") or "", output)
            respond({"id": request_id, "audio": output})
        except (OSError, ValueError) as error:
            respond({"id": request_id, "error": str(error)})
    return 0


if __name__ == "__main__":
    sys.exit(main())
