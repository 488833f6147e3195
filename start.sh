#!/usr/bin/env bash
# Starts the program as a user would: the stand-in Server (stubs/Сервер) on a fresh exchange directory with a copy
# of its sample data, CL.DIR pointing the client at it, then the client under the current display (or Xvfb).
# Usage: ./start.sh [working directory]   (default: a new temporary directory)
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/src/PRIBEREX.vbproj" -nologo -v q
dotnet build "$root/stubs/Сервер/Сервер.vbproj" -nologo -v q
# A PDF queue as the default printer, for printing (needs root and Debian's cups, printer-driver-cups-pdf).
if [ -x "$root/.ci/printer" ] && [ "$(id -u)" = 0 ] && command -v cupsd >/dev/null; then "$root/.ci/printer" || true; fi

work=${1:-$(mktemp -d)}
mkdir -p "$work/обмен" "$work/данные"
cp -r "$root/stubs/Сервер/данные/." "$work/данные/"
mono "$root/stubs/Сервер/bin/Debug/net48/Сервер.exe" "$work/обмен" "$work/данные" &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
printf '%s\r\n' "$work/обмен" | iconv -f UTF-8 -t CP866 > "$work/CL.DIR"
# Program updates are looked for on this machine only (serve a folder with manifest.xml there to offer one).
[ -f "$work/PRIBEREX.настройки.xml" ] || cat > "$work/PRIBEREX.настройки.xml" <<'XML'
<Настройки>
  <Настройка ключ="АдресОбновлений">http://127.0.0.1:8765/</Настройка>
</Настройки>
XML
echo "Рабочий каталог: $work; пользователи ADMIN (пароль 1) и BUH (пароль 2)"

cd "$work"
export MONO_IOMAP=all
export LANG=ru_RU.UTF-8
client="$root/src/bin/Debug/net48/PRIBEREX.exe"
if [ -n "${DISPLAY:-}" ]; then
    mono "$client"
else
    xvfb-run -a -s "-screen 0 1280x1024x24" mono "$client"
fi
