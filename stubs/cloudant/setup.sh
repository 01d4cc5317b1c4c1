#!/bin/sh
# Replacement for Cloudant: puts in, afresh, what the cloud side owns for the PeltaRix service of
# site EID: the database evac_EID (emptied if it was there), the sitedetails document the service
# must find at start, and the design document "monitor" whose filter personnel_prebooked lets
# through the personnel documents and the prebookedVisitor documents that the service did not
# write itself (changed_source base_EID), which the service's change feed reads.
# Usage: setup.sh URL KEY PASSWORD EID      (URL as http://127.0.0.1:PORT)
set -e
URL=${1:?url}
KEY=${2:?key}
PASSWORD=${3:?password}
EID=${4:?eid}
DB="$URL/evac_$EID"
put() {
    curl -s -f -o /dev/null -u "$KEY:$PASSWORD" -H 'Content-Type: application/json' -X PUT "$@"
}
curl -s -o /dev/null -u "$KEY:$PASSWORD" -X DELETE "$DB"
put "$DB"
put "$DB/sitedetails" -d '{}'
put "$DB/_design/monitor" -d '{"filters":{"personnel_prebooked":"function (doc, req) { return doc.type === \"personnel\" || (doc.type === \"prebookedVisitor\" && doc.changed_source !== \"base_'"$EID"'\"); }"}}'
