#!/usr/bin/env bash
# The project's tests: serves temporary copies of the page folders with serve.sh on loopback ports
# and checks each page's jobs through HTTP. The last line says how many passed and failed.
set -u
cd "$(dirname "$0")"
dotnet build 003_SaveLoadSampleWeb/src -nologo -v q || exit 1
tmp=$(mktemp -d)
servers=()
trap 'kill "${servers[@]}" 2>/dev/null; wait; rm -rf "$tmp"' EXIT
passed=0
failed=0

check() { # NAME COMMAND...: one test
	if "${@:2}"; then passed=$((passed + 1)); echo "ok: $1"
	else failed=$((failed + 1)); echo "FAILED: $1"; fi
}

serve() { # FOLDER PORT PAGE: serves a copy of FOLDER, built already, and waits until PAGE answers
	cp -r "$1" "$tmp/$2"
	rm -f "$tmp/$2"/*.csproj
	./serve.sh "$tmp/$2" "$2" > "$tmp/$2.log" 2>&1 &
	servers+=($!)
	for _ in $(seq 60); do
		curl -sf -o /dev/null "http://127.0.0.1:$2/$3" && return
		sleep 1
	done
	cat "$tmp/$2.log"
}

# 003: the SaveLoadSample page
site=$tmp/18080
page=http://127.0.0.1:18080/SaveLoadSampleTestPage.aspx
serve 003_SaveLoadSampleWeb/src 18080 SaveLoadSampleTestPage.aspx

post() { # FILE: posts FILE's text as the page's serializedDiagram field
	local state
	state=$(curl -s "$page" | sed -n 's/.*id="__VIEWSTATE" value="\([^"]*\)".*/\1/p')
	rm -f "$site/Diagram.png" "$site/Diagram.pdf"
	curl -s -o /dev/null --data-urlencode "__VIEWSTATE=$state" --data-urlencode "serializedDiagram@$1" "$page"
}

exported() { # the PNG and the PDF written by the last post
	[ "$(head -c 4 "$site/Diagram.png" | tail -c 3)" = PNG ] && [ "$(head -c 5 "$site/Diagram.pdf")" = %PDF- ]
}

post "$site/test.xml"
check "a posted diagram is written as Diagram.png and Diagram.pdf" exported
post /dev/null
check "an empty post writes neither" test ! -e "$site/Diagram.png" -a ! -e "$site/Diagram.pdf"
check "the page shows test.xml HTML-encoded" grep -q '&lt;Diagram&gt;' <(curl -s "$page")
rm "$site/test.xml"
check "the field is empty without test.xml" grep -q 'name="serializedDiagram"[^>]*></textarea>' <(curl -s "$page")

# 004: GetLinks.aspx, which answers the WebCrawler client
serve 004_WebCrawler/web 18081 WebCrawlerTestPage.html
links() { # URL: GetLinks.aspx's answer for URL, followed by its status code
	curl -s -w '%{http_code}' -G --data-urlencode "url=$1" http://127.0.0.1:18081/GetLinks.aspx
}
cat > "$tmp/18081/links.html" <<'HTML'
<a href="http://one.example/a">one</a> <A HREF=https://two.example:8443/b>two</A>
<a href="http://one.example/c">one again</a> <a href="/relative">here</a> <a href="ftp://three.example/">ftp</a>
HTML
check "each linked http or https host is answered once" \
	test "$(links http://127.0.0.1:18081/links.html)" = "$(printf 'one.example\ntwo.example\n200')"
check "a page that can't be downloaded gives an empty answer with status 200" \
	test "$(links http://127.0.0.1:1/)" = 200

echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
