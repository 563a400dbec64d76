# Pieces of the Windows host that NFETaltatix expects, for Linux under Mono. Sourced by
# stubs/iniciar.sh (the start command) and by the tests (tests/run.sh). Every function is
# idempotent.

STUBS="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
RAIZ="$(dirname "$STUBS")"
export LANG=pt_BR.UTF-8 MONO_IOMAP=all
CERT_SENHA=taltatix
CERT_SUJEITO="/C=BR/O=ICP-Brasil/OU=Certificado PJ A1/CN=EMPRESA DEMONSTRACAO LTDA:11222333000181"

compilar() {
    dotnet build "$RAIZ/src/NFETaltatix.vbproj" -v q -nologo >/dev/null &&
    dotnet build "$STUBS/SqlServer/SqlServer.vbproj" -v q -nologo -o "$STUBS/SqlServer/bin" >/dev/null &&
    dotnet build "$STUBS/Sefaz/Sefaz.vbproj" -v q -nologo -o "$STUBS/Sefaz/bin" >/dev/null
}

# The company's certificate: a test CA and an e-CNPJ-like certificate, in the user's store "MY"
# with its private key; the CA is trusted by Mono's chain check (BTLS store and certmgr's).
preparar_certificado() {
    if certmgr -list -c My 2>/dev/null | grep -q "11222333000181"; then return 0; fi
    local d; d="$(mktemp -d)"
    (
        cd "$d" || exit 1
        cat > ca.cnf <<'EOF'
[req]
distinguished_name=dn
[dn]
[v3_ca]
basicConstraints=critical,CA:TRUE
keyUsage=critical,keyCertSign,cRLSign
subjectKeyIdentifier=hash
authorityKeyIdentifier=keyid:always
[v3_emp]
basicConstraints=critical,CA:FALSE
keyUsage=critical,digitalSignature,nonRepudiation,keyEncipherment
subjectKeyIdentifier=hash
authorityKeyIdentifier=keyid
[crl_ext]
authorityKeyIdentifier=keyid:always
[ca]
default_ca=ca1
[ca1]
database=index.txt
crlnumber=crlnumber
default_md=sha256
default_crl_days=3650
EOF
        touch index.txt; echo 01 > crlnumber
        openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 3650 -config ca.cnf \
            -extensions v3_ca -subj "/C=BR/O=ICP-Brasil/CN=AC TESTE NFE" 2>/dev/null &&
        openssl req -newkey rsa:2048 -nodes -keyout emp.key -out emp.csr -subj "$CERT_SUJEITO" 2>/dev/null &&
        openssl x509 -req -in emp.csr -CA ca.crt -CAkey ca.key -CAcreateserial -out emp.crt -days 1825 \
            -extfile ca.cnf -extensions v3_emp 2>/dev/null &&
        openssl ca -gencrl -keyfile ca.key -cert ca.crt -out ca.pem.crl -config ca.cnf -crlexts crl_ext 2>/dev/null &&
        openssl crl -in ca.pem.crl -outform DER -out ca.crl &&
        openssl x509 -in ca.crt -outform DER -out ca.cer &&
        openssl pkcs12 -export -in emp.crt -inkey emp.key -out emp.pfx -passout pass:$CERT_SENHA \
            -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 &&
        certmgr -add -c -p $CERT_SENHA My emp.pfx >/dev/null &&
        certmgr -importKey -c -p $CERT_SENHA My emp.pfx >/dev/null &&
        certmgr -add -c -m Trust ca.cer >/dev/null &&
        certmgr -add -crl -m Trust ca.crl >/dev/null &&
        certmgr -add -crl -m CA ca.crl >/dev/null &&
        mkdir -p /usr/share/.mono/new-certs/Trust &&
        cp ca.crt "/usr/share/.mono/new-certs/Trust/$(openssl x509 -subject_hash -noout -in ca.crt).0"
    ) || { echo "certificado: falhou" >&2; return 1; }
    rm -rf "$d"
    # Mono's store names are case-sensitive; the program opens "MY".
    ln -sfn My "$HOME/.config/.mono/certs/MY"
}

# The install folder: the build output, the NFE tree reached by every spelling the code uses,
# and c:\taltatix (a relative c:/taltatix under the working folder) reaching the folder itself.
preparar_pasta() {
    local p="$1" d
    mkdir -p "$p"
    cp -r "$RAIZ/src/bin/Debug/." "$p/"
    for d in ENVIO ENVIO/ASSINA ENVIO/PROTOCOLO CANCELAMENTO CANCELAMENTO/RETORNO CARTA CARTA/RETORNO \
             DANF DANF/CODIGOBARRA ENTRADA ENTRADA/EVENTOS ENTRADA/DOWNLOADSNFE INUTILIZACAO INUTILIZACAO/RETORNO; do
        mkdir -p "$p/NFE/$d"
        ln -sfn "$(basename "$d")" "$p/NFE/$(dirname "$d")/$(basename "$d" | tr A-Z a-z)"
    done
    ln -sfn NFE "$p/nfe"
    mkdir -p "$p/c:"
    ln -sfn "$p" "$p/c:/taltatix"
}

# The SQL Server stand-in on localhost:$2 with the schema and the given rows; TALTATIX.UDL
# beside the exe points the program at it.
iniciar_banco() {
    local p="$1" porta="$2" dados="$3"
    mkdir -p "$p/BANCO"
    pkill -f "[S]qlServer.exe $porta " || true
    mono "$STUBS/SqlServer/bin/SqlServer.exe" "$porta" "$p/BANCO/taltatix.db" "$RAIZ/src/schema.sql" $dados \
        > "$p/BANCO/sqlserver.log" 2>&1 &
    esperar "$p/BANCO/sqlserver.log" "listening" || return 1
    printf '[oledb]\r\n; Everything after this line is an OLE DB initstring\r\nProvider=SQLOLEDB.1;Persist Security Info=False;User ID=SA;Initial Catalog=taltatix;Data Source=localhost,%s\n' "$porta" > "$p/TALTATIX.UDL"
}

# The SEFAZ stand-in on localhost:$2, serving the suppliers' notes and keeping its records beside
# the database; every web service address in NFETaltatix.exe.config points at it, its host kept in
# the path (the stand-in tells the homologation environment by it).
iniciar_sefaz() {
    local p="$1" porta="$2"
    pkill -f "[S]efaz.exe $porta " || true
    mono "$STUBS/Sefaz/bin/Sefaz.exe" "$porta" "$STUBS/Sefaz/notas" "$p/BANCO/sefaz.xml" > "$p/sefaz.log" 2>&1 &
    esperar "$p/sefaz.log" "listening" || return 1
    sed -i -E "s#<value>https?://([^/]+)/#<value>http://localhost:$porta/\1/#" "$p/NFETaltatix.exe.config"
}

iniciar_tela() {
    if [ -z "$DISPLAY" ]; then
        local n=77
        while [ -e "/tmp/.X11-unix/X$n" ] || [ -e "/tmp/.X$n-lock" ]; do n=$((n + 1)); done
        Xvfb ":$n" -screen 0 1280x1024x24 >/dev/null 2>&1 &
        export DISPLAY=":$n"
        sleep 1
        # A window manager, as Windows always has: minimizing needs one.
        openbox >/dev/null 2>&1 &
        # And a notification area, where the program's icon lives.
        trayer --edge bottom --align right >/dev/null 2>&1 &
    fi
}

esperar() {
    local i
    for i in $(seq 1 60); do grep -q "$2" "$1" 2>/dev/null && return 0; sleep 0.5; done
    echo "não iniciou: $1" >&2; return 1
}
