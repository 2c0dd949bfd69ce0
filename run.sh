#!/usr/bin/env bash
# Installs what the filer needs (as root), builds it with its stand-ins, then runs its tests or starts it.
#   bash run.sh test
#   bash run.sh start [ACCOUNT PASSWORD QUOTA_LIMIT_KB ALL_MAIL_NAME]
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
packages=${NUGET_PACKAGES:-$HOME/.nuget/packages}

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v cert-sync >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-devel libmono-system-windows-forms4.0-cil ca-certificates-mono xvfb xauth
fi

# The program's fixed host names point at this machine.
grep -q "imap.gmail.com" /etc/hosts || echo "127.0.0.1 imap.gmail.com" >> /etc/hosts
grep -q "toolsmith.example" /etc/hosts || echo "127.0.0.1 toolsmith.example" >> /etc/hosts

# A certificate for imap.gmail.com that this machine and Mono trust.
key=/etc/ssl/private/imap.gmail.com.key
crt=/usr/local/share/ca-certificates/imap.gmail.com.crt
if [ ! -f "$key" ] || [ ! -f "$crt" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=imap.gmail.com \
        -addext subjectAltName=DNS:imap.gmail.com -keyout "$key" -out "$crt" 2>/dev/null
    update-ca-certificates >/dev/null
fi
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt

for project in tests/Tests.vbproj stubs/Cmd/Cmd.vbproj stubs/Gmail/Gmail.vbproj; do
    dotnet build -nologo -v q -clp:NoSummary "$root/$project"
done
openssl pkcs12 -export -in "$crt" -inkey "$key" -out "$root/stubs/bin/imap.gmail.com.pfx" -passout pass:

export PATH="$root/stubs/bin:$PATH" MONO_IOMAP=all
display() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1024x768x24" "$@"; fi; }

case "${1:-}" in
test)
    export TZ=UTC
    display mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
        "$root/tests/bin/Debug/net48/Tests.dll" -parallel none -noshadow ;;
start)
    "$root/stubs/bin/GmailImap" "$root/stubs/bin/imap.gmail.com.pfx" "${2:-you@gmail.com}" "${3:-secret1}" \
        "${4:-15728640}" "${5:-All Mail}" &
    python3 -m http.server 80 --bind 127.0.0.1 --directory "$root/stubs/UpdateSite" >/dev/null 2>&1 &
    trap 'kill $(jobs -p) 2>/dev/null' EXIT
    cd "$root/src/bin/Debug/net48"
    display mono webMailFiler.exe ;;
*)
    echo "usage: bash run.sh test | bash run.sh start [ACCOUNT PASSWORD QUOTA_LIMIT_KB ALL_MAIL_NAME]" >&2
    exit 2 ;;
esac
