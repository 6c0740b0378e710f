#!/usr/bin/env bash
# Builds BrisaNix, starts the official-site stand-in (stubs/KeirinSite) on a free local port and runs
# the program under Mono against it. Stops the stand-in when the program ends.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)

dotnet build BrisaNix.sln -nologo -v quiet

# A free port on 127.0.0.1: one that nothing answers on.
port=""
for _ in $(seq 1 50); do
  candidate=$((20000 + RANDOM % 20000))
  if ! (exec 3<>"/dev/tcp/127.0.0.1/$candidate") 2>/dev/null; then port=$candidate; break; fi
done
[ -n "$port" ] || { echo "no free port found" >&2; exit 1; }

# The stand-in serves this folder's files as they are: an update manifest that names this version.
files=$(mktemp -d)
cat > "$files/manifest.json" <<'JSON'
{"version": "1.0.0", "minVersion": "", "updateZipUrl": "", "updateZipSha256": ""}
JSON

mono "$root/stubs/KeirinSite/bin/Debug/net48/KeirinSite.exe" "$port" "$files" &
site=$!
trap 'kill "$site" 2>/dev/null || true; rm -rf "$files"' EXIT
for _ in $(seq 1 50); do
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
  sleep 0.2
done

export BRISANIX_KEIRIN_SITE="http://127.0.0.1:$port"
export BRISANIX_LICENSE_URL="http://127.0.0.1:$port/keirin/api/license.php"
export BRISANIX_UPDATE_MANIFEST="http://127.0.0.1:$port/manifest.json"
export PATH="$root/stubs/bin:$PATH"
export MONO_IOMAP=all

app="$root/002_BrisaNixApp/src/bin/Debug/net48/BrisaNix.exe"
if [ -n "${DISPLAY:-}" ]; then
  mono "$app" "$@"
else
  xvfb-run -a mono "$app" "$@"
fi
