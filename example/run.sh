#!/usr/bin/env bash
# The example: builds it, starts the SQL Server stand-in with the schema and the example's own rows
# (register folders, stamp image and font, counters) and the time-stamp stand-in, makes the signing
# certificate, registers a sample file (or the one given) as incoming and outgoing, prints both
# results, and stops the stand-ins.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build example -nologo -v q >/dev/null
export LANG=es_ES.UTF-8 MONO_IOMAP=all
muestra=$(readlink -f "${1:-example/muestra.pdf}")
datos=$(mktemp -d)
raiz="$datos/registro"
mkdir -p "$raiz"/entrada/originales/{documentos,Imagenes} "$raiz"/entrada/registros \
  "$raiz"/SALIDA/ORIGINALES/{documentos,Imagenes} "$raiz"/SALIDA/REGISTROS "$raiz"/sello
cp example/sello.png "$raiz/sello/"
cp /usr/share/fonts/truetype/liberation/LiberationSans-Regular.ttf "$raiz/sello/HELVETICA.TTF"
anio=$(date +%Y)
{
  echo "USE REGES"; echo "GO"
  echo "INSERT INTO General (CarpetaRaiz, borrado) VALUES ('$raiz', 0)"
  parametro() { echo "INSERT INTO Parametros (clave, parametro, valor, tipovalor, bloqueado) VALUES ('$1', '$1', '$2', 'string', 0)"; }
  parametro "rutaoriginalesentrada$anio" 'R:\entrada\originales\'
  parametro "rutaregistrosentrada$anio" 'R:\entrada\registros\'
  parametro "rutaoriginalessalida$anio" 'R:\SALIDA\ORIGINALES\'
  parametro "rutaregistrossalida$anio" 'R:\SALIDA\REGISTROS\'
  parametro "registroentrada$anio" 0
  parametro "registrosalida$anio" 0
  for tipo in entrada salida; do
    parametro "sello$tipo" "$raiz/sello/sello.png"
    parametro "sello${tipo}coordenadax" 400; parametro "sello${tipo}coordenaday" 760
    parametro "sello${tipo}numeroregistrocoordenadax" 420; parametro "sello${tipo}numeroregistrocoordenaday" 800
    parametro "sello${tipo}fechacoordenadax" 420; parametro "sello${tipo}fechacoordenaday" 785
    parametro "sello${tipo}horacoordenadax" 420; parametro "sello${tipo}horacoordenaday" 770
  done
} > "$datos/ejemplo.sql"
source stubs/iniciar.sh src/sql/schema.sql "$datos/ejemplo.sql"
# The certificate where selloRegistro looks (c:\firma\Sello\api\), below the example's working folder.
mkdir -p "$datos/c:/firma/Sello/api"
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$datos/sello.key" -out "$datos/sello.crt" -days 365 -subj "/CN=Sello de ejemplo" 2>/dev/null
openssl pkcs12 -export -in "$datos/sello.crt" -inkey "$datos/sello.key" -out "$datos/c:/firma/Sello/api/SELLOCAMERFIRMA.p12" \
  -passout pass:CERTIFICATE_PASSWORD -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
ejemplo=$(readlink -f example/bin/Debug/net48/Ejemplo.exe)
(cd "$datos" && TMPDIR="$datos" mono "$ejemplo" "$muestra") | tee "$datos/resultado.txt"
# Both results are PDFs that exist.
while read -r etiqueta fichero; do ls -l "${fichero//\\//}"; done < "$datos/resultado.txt"
