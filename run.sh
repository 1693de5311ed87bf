#!/usr/bin/env bash
# Opens SmartEditor under Mono on the paper given (a UTF-8 text file, one paragraph a line) with
# the Word stand-in, and the DeepSeek stand-in on 127.0.0.1 as its API.
set -euo pipefail
cd "$(dirname "$0")"
doc="$(realpath "${1:-stubs/Word/sample.txt}")"
port="${DEEPSEEK_PORT:-8765}"
[ -f src/bin/Debug/net48/BelbeRia.exe ] || dotnet build src/BelbeRia.vbproj
[ -f stubs/deepseek/bin/Debug/net48/DeepSeekStandIn.exe ] || dotnet build stubs/deepseek/DeepSeekStandIn.vbproj
mono stubs/deepseek/bin/Debug/net48/DeepSeekStandIn.exe "$port" &
standin=$!
trap 'kill $standin' EXIT
# apiUrl lives in the program's VB settings, which Mono keeps in its registry folder.
dir="$HOME/.mono/registry/CurrentUser/software/vb and vba program settings/myapp/bin"
url="http://127.0.0.1:$port/v1/chat/completions"
mkdir -p "$dir"
[ -f "$dir/values.xml" ] || printf '<values>\n</values>\n' > "$dir/values.xml"
sed -i '/<value name="apiUrl"/,/<\/value>/d' "$dir/values.xml"
sed -i "s#</values>#<value name=\"apiUrl\"\ntype=\"string\">$url</value>\n</values>#" "$dir/values.xml"
export WORD_STANDIN_DOC="$doc" MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/BelbeRia.exe
else
  mono src/bin/Debug/net48/BelbeRia.exe
fi
