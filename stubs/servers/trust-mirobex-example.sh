#!/usr/bin/env bash
# Stand-in setup: points mirobex.example at this machine and makes Mono trust the update server stand-in's self-signed certificate.
# Run as root (it appends to /etc/hosts) after building stubs/servers/MirobexUpdateServer.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
server="$here/MirobexUpdateServer/bin/Release/net48/MirobexUpdateServer.exe"
cert_dir="${MIROBEX_CERT_DIR:-${XDG_CONFIG_HOME:-$HOME/.config}/mirobex-stand-in/tls}"
if ! grep -Eq '^[[:space:]]*127\.0\.0\.1[[:space:]].*\bmirobex\.example\b' /etc/hosts; then
  echo "127.0.0.1 mirobex.example" >> /etc/hosts
fi
# Creates the certificate on first use (openssl); later runs reuse it.
mono "$server" --make-cert --cert-dir "$cert_dir"
# Mono's own trust store for this user (BTLS and the managed store); the system store is left as it is.
cert-sync --user "$cert_dir/mirobex.example.crt"
