#!/bin/sh
# Stand-in for NorleTra Anywhere: writes its state afresh to DIR/anywhere.json, starts server.js
# in the background on 127.0.0.1:PORT (HTTPS for the REST calls, plain HTTP as the proxy that
# http_proxy names), writes its pid to DIR/anywhere.pid and its output to DIR/anywhere.log, and
# returns once it answers. Its certificate comes from make-certs.sh, run on CERTDIR (default:
# run/anywhere-certs at the top of the repository) when that has none yet.
# Usage: start.sh PORT DIR EID USER PASSWORD CLOUDANT_URL CLOUDANT_KEY CLOUDANT_PASSWORD
#   USER, PASSWORD: the site's Anywhere login (<NorletraAnywhereApiUsername>/<...Password>)
#   CLOUDANT_*: what getCloudantUrl and the station-key service hand out
# A test sets use_cloudant (1 at start), site {latitude, longitude, radius} and places
# [{latitude, longitude, address}] in DIR/anywhere.json, and reads there what the service sent:
# app_settings, station_key, permissions and site_name.
# Stop it with stop.sh DIR. The service then uses <NorletraAnywhereHost> 127.0.0.1:PORT and
# http_proxy=http://127.0.0.1:PORT (with no_proxy=127.0.0.1,localhost).
set -e
PORT=${1:?port}
DIR=${2:?folder}
HERE=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$DIR"
DIR=$(cd "$DIR" && pwd)
CERTDIR=${CERTDIR:-$HERE/../../run/anywhere-certs}
[ -f "$CERTDIR/server.pem" ] || sh "$HERE/make-certs.sh" "$CERTDIR"
node -e '
const [file, eid, username, password, url, key, pw] = process.argv.slice(1);
require("fs").writeFileSync(file, JSON.stringify({
  eid, username, password, use_cloudant: 1,
  cloudant_url: url, cloudant_key: key, cloudant_password: pw,
  site: null, places: [], site_name: null, app_settings: null, station_key: null, permissions: {}
}, null, 2));' "$DIR/anywhere.json" "${3:?eid}" "${4:?user}" "${5:?password}" "${6:?cloudant url}" "${7:?cloudant key}" "${8:?cloudant password}"
node "$HERE/server.js" "$PORT" "$DIR/anywhere.json" "$CERTDIR" < /dev/null > "$DIR/anywhere.log" 2>&1 &
echo $! > "$DIR/anywhere.pid"
for i in $(seq 50); do
    if curl -s -o /dev/null --cacert "$CERTDIR/ca.pem" "https://127.0.0.1:$PORT/"; then
        exit 0
    fi
    kill -0 "$(cat "$DIR/anywhere.pid")" 2>/dev/null || break
    sleep 0.2
done
echo "the NorleTra Anywhere stand-in did not answer on 127.0.0.1:$PORT (see $DIR/anywhere.log)" >&2
exit 1
