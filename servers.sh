#!/usr/bin/env bash
# Starts the local servers that MIRATIX.DATA runs against here, each only when nothing listens on
# its port yet: MariaDB with the schema and the SQL Server stand-in (14330), the GRE API stand-in
# (18080) and Azurite's blob service (10000).
set -euo pipefail
cd "$(dirname "$0")"

bash stubs/sqlserver/start.sh
bash stubs/greapi/start.sh

if ! (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null; then
    [ -x node_modules/.bin/azurite-blob ] || npm install --no-audit --no-fund
    setsid nohup node_modules/.bin/azurite-blob --blobHost 127.0.0.1 --blobPort 10000 \
        --location /tmp/azurite --skipApiVersionCheck --loose > /tmp/azurite.log 2>&1 < /dev/null &
    for _ in $(seq 1 60); do (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null && break; sleep 0.5; done
fi
